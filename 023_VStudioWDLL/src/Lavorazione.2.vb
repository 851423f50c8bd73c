Imports VStudioClass.Utility
Imports System.Windows
Imports VStudioClass.Utility.Ini


Partial Public Class Lavorazione

    ''' <summary>
    ''' Evento che aggiorna le variabili utilizzate all'interno della fase di lavorazione.
    ''' </summary>
    Public Shared Event InizioLavorazione2 As InizioLavorazione2EventHandler

    ''' <summary>
    ''' Evento che imposta il testo delle label dei layer.
    ''' </summary>
    Public Shared Event SetLayerLable As SetLayerLableEventHandler

    ''' <summary>
    ''' Evento che abilita la visibilità delle label nella WPF.
    ''' </summary>
    Public Shared Event SetLayerLableVisibility As SetLayerLableVisibilityEventHandler

    ''' <summary>
    ''' Evento che abilita l'utilizzo della velocità proporzionale anche nella 
    ''' Terza fase di centroggiatura.
    ''' </summary>
    Public Shared Event SetsldSpeedValue As SetsldSpeedValueEventHandler

    ''' <summary>
    ''' Evento che inizia la terza fase di lavorazione (fase di centraggio).
    ''' </summary>
    Public Shared Event InizioLavorazione3 As InizioLavorazione3EventHandler

    ''' <summary>
    ''' Evento che individua lo stato di START ciclo (START premuto oppure impulso esterno).
    ''' </summary>
    Public Shared Event PremutoStart As PremutoStartEventHandler

    ''' <summary>
    ''' Evento che gestisce l'abilitazione/disabilitazione del pulsante STOP/PAUSA.
    ''' </summary>
    Public Shared Event EnableStop As EnableStopEventHandler

    ''' <summary>
    ''' Evento che permette manualmente di avere un END anche esterno alla 
    ''' lavorazione automatica con i sensori puntoforme, i vacuostati
    ''' e i sensori di fine asta distributore, il bypass del START e STOP e
    ''' gestisce inoltre la parte ad alta velocità della macchina e l'elijump.
    ''' Tutto avviene in maniera automatica.
    ''' </summary>
    Public Shared Event FineLavorazione1 As FineLavorazione1EventHandler


    ''' <summary>
    ''' Evento che gestisce i messaggi e le emergenze durante la lavorazione.
    ''' </summary>
    Public Shared Event MessVarie As MessVarieEventHandler


    ''' <summary>
    ''' Evento che permette di capire se si esegue una chiamata ad una sub o ad un evento
    ''' specifico da poter utilizzare per gestire separatamente gli aggiornamenti del DataBase.
    ''' </summary>
    Public Shared Event CallEndSub As CallEndSubEventHandler


    ''' <summary>
    ''' Evento che minimizza o massimizza la form principale.
    ''' </summary>
    Public Shared Event MainWindowsState As MainWindowsStateEventHandler

    ''' <summary>
    ''' Evento che abilita/disabilita il Form principale.
    ''' </summary>
    Public Shared Event EnableMainForm As EnableMainFormEventHandler

    ''' <summary>
    ''' Evento che gestisce l'allarme di lavorazione in corso toolRoxy.
    ''' </summary>
    Public Shared Event RoxyInCorso As RoxyInCorsoEventHandler

    ''' <summary>
    ''' Evento che visualizza messaggi di lavorazione e statistiche.
    ''' </summary>
    Public Shared Event VisualizzaMessaggioLavorazione As VisualizzaMessaggioLavorazioneEventHandler


    ''' <summary>
    ''' Evento che setta le variabili gestendo il grafico del bicromatico.
    ''' </summary>
    Public Shared Event EnableObj As EnableObjEventHandler
    ''' <summary>
    ''' Evento che setta la visibilità degli oggetti bicromatici della finestra 
    ''' principale (immagini e colori) durante tutta la lavorazione attivando e 
    ''' disattivando gli oggetti dall'albero grafico.
    ''' </summary>
    Public Shared Event SetObjVisibility As SetObjVisibilityEventHandler

    ''' <summary>
    ''' Evento che visualizza lo stato della lavorazione nel tab Manual e nella finestra 
    ''' principale per i tre Bloccaggi se il layer 4 è attivo.
    ''' </summary>
    Public Shared Event MessaggioBloccaggi As MessaggioBloccaggiEventHandler

    ''' <summary>
    ''' Evento che permette di attendere la pressione sindacatore perchè effettui
    ''' la stampa. La condizione di pressione e vuoto devono permettere 
    ''' l'avanzamento del tavolo e non il suo arresto.
    ''' Utile solo nella prima fase dove la pressione vacuostato si mantiene
    ''' attiva finchè l'oggetto non si completa e durante la sua espulsione.
    ''' </summary>
    Public Shared Event Pressione As PressioneEventHandler

    ''' <summary>
    ''' Evento che abilita il pulsante di START (PREMI START + SIRENA) e lo attiva con la
    ''' Pressing Key (solo per la fase di lavorazione). Si disattiva tramite Pressing Key 
    ''' nel layer 3
    ''' </summary>
    Public Shared Event EnableStart As EnableStartEventHandler

    ''' <summary>
    ''' Evento che visualizza lo stato di attesa vuoto del vacuostato Anteriore o 
    ''' Posteriore nella seconda fase di lavorazione (comparira' solo sul PC Operatore).
    ''' </summary>
    Public Shared Event MessaggioAttesaVuoto As MessaggioAttesaVuotoEventHandler

    ''' <summary>
    ''' Evento che visualizza lo stato di assenza vuoto del vacuostato Anteriore o 
    ''' Posteriore nella seconda fase di lavorazione (comparira' solo sul PC Operatore).
    ''' </summary>
    Public Shared Event MessaggioVuoto As MessaggioVuotoEventHandler

    ''' <summary>
    ''' Evento che visualizza il messaggio di modalità Operatore o Proximity.
    ''' </summary>
    Public Shared Event SetlstMessSource As SetlstMessSourceEventHandler

    ''' <summary>
    ''' Evento che gestisce il cambio delle grafiche del bloccaggio.
    ''' </summary>
    Public Shared Event GraficaBloccaggi As GraficaBloccaggiEventHandler

    End Class
