Imports VStudioClass

''' <summary>
''' Every member here is one shared copy for the whole assembly; VSettings, PathSettings and
''' CurrentProjectPath stay Nothing until code assigns them.
''' </summary>
Friend Module VariabiliGlobali

    ''' <summary>
    ''' Modalità Zoom e Drag abilitata.
    ''' </summary>
    Public Zooming As Boolean = False

    ''' <summary>
    ''' Contiene le impostazioni di VStudio.
    ''' </summary>
    Public VSettings As Setting

    ''' <summary>
    ''' Cartella del file di impostazioni principale.
    ''' </summary>
    Public PathSettings As String

    ''' <summary>
    ''' Percorso del progetto attualmente caricato.
    ''' </summary>
    Public CurrentProjectPath As String

    ''' <summary>
    ''' Indica se il progetto corrente è stato modificato. Aggiornare questa variabile sull'evento On-Modify.
    ''' </summary>
    Public PrjChanged As Boolean

End Module
