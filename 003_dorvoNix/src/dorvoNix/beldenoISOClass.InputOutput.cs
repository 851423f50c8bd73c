using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;


namespace dorvoNix
{
	public partial class beldenoISOClass
	{
        /// <summary>
        /// Maps a physical input number to its logical number for a T1006-class board in mill mode.
        /// Any number without a case, including 0, returns 0, which callers treat as "no mapping".
        /// </summary>
        public static byte GetInputT1006Mill(byte n)
        {
            switch (n)
            {
                // I1   Media/alta frequenza
                case 1:
                    return 1;
                // I2   Bassa frequenza
                case 2:
                    return 2;
                // I3   Contatore orafo mandrino/alberino
                case 3:
                    return 3;
                // I15  Arresto di emergenza asservito dal gestore in macchina
                case 12:
                    return 4;
                // I16  Porta di protezione asservita dal gestore in macchina
                case 13:
                    return 5;
                // Ignoro Infrarosso chiusura pinza
                case 35:
                    return 15;
                // Ignoro Infrarosso pressione attivata
                case 36:
                    return 16;
                // I26  Sblocco volano 
                case 25:
                    return 6;
                // I27  Benservito di sblocco volano
                case 26:
                    return 7;
                // I29  Benservito di sblocco volano ausiliario
                case 28:
                    return 9;
                // I30  Benservito di chiusura pinza
                case 29:
                    return 10;
                // I31  Solenoide da usare per pinza ausiliaria
                case 30:
                    return 11;
                // I32  Condizione di "pezzo in pinza"
                case 31:
                    return 12;
                // I33  Richiesta di chiusura pinza
                case 32:
                    return 13;
                // I34  Richiesta di apertura pinza
                case 33:
                    return 14;
                // I35  Uscita dalla modalità automatica
                case 34:
                    return 8;
                default:
                    break;
            }
            return 0;
        }
        /// <summary>
        /// Same contract as the mill table, used when fFresa and fVseries are both set. It returns
        /// 0 for unmapped numbers.
        /// </summary>
        public static byte GetInputEI800MillVseries(byte n)
        {
            switch (n)
            {
                // I1   Enable corrente
                case 1:
                    return 1;
                // I2   Allarme azionamento
                case 2:
                    return 2;
                // I3   Contatore orafo mandrino/alberino
                case 3:
                    return 3;
                // I15  Arresto di emergenza asservito dal gestore in macchina
                case 12:
                    return 4;
                // I16  Porta di protezione asservita dal gestore in macchina
                case 13:
                    return 5;
                // Ignoro Infrarosso chiusura pinza
                case 35:
                    return 15;
                // Ignoro Infrarosso pressione attivata
                case 36:
                    return 16;
                // CZ   Zero asse Z
                case 25:
                    return 6;
                // CX   Zero asse X
                case 26:
                    return 7;
                // START ciclo automatico
                case 28:
                    return 9;
                // BIT/I0   Sblocco volano
                case 29:
                    return 10;
                // BIT/I1   Benservito di sblocco volano
                case 30:
                    return 11;
                // BIT/I2   Benservito di sblocco volano ausiliario
                case 31:
                    return 12;
                // BIT/I3   Solenoide da usare per pinza ausiliaria
                case 32:
                    return 13;
                // BIT/I4   Condizione di pezzo in pinza
                case 33:
                    return 14;
                // BIT/I5   Richiesta di chiusura pinza
                case 34:
                    return 8;

                default:
                    break;
            }
            return 0;
        }
        /// <summary>
        /// Input table for Geminus machines. Only the eight listed physical inputs map, and every
        /// other number returns 0.
        /// </summary>
        public static byte GetInputT1006Geminus(byte n)
        {
            switch (n)
            {
                // START ciclo automatico
                case 38:
                    return 14;
                // I15  Arresto di emergenza asservito dal gestore in macchina
                case 1:
                    return 8;
                // asse Z1
                case 12:
                    return 11;
                // asse Z2
                case 13:
                    return 12;
                // asse C1
                case 39:
                    return 1;
                // asse C2
                case 41:
                    return 2;
                // asse C3
                case 40:
                    return 3;
                // asse C4
                case 42:
                    return 4;
                default:
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Picks the input table from the board type and the mode flags. The order of the checks
        /// matters: fSistema wins over fFresa, fFresa over fGeminus, and fGeminus over fVseries. If
        /// you reorder them, machines with more than one flag set will resolve differently.
        /// </summary>
        public static byte Input2Input(uint n) { return Input2Input((byte)n); }

        public static byte Input2Input(byte n)
        {
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110 
                    if (fSistema) return GetInputT1110Sys(n);
                    return GetInputT1110(n);

                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                    if (fSistema) return GetInputT1006Sys(n);
                    if (fFresa)
                    {
                        if (fVseries) return GetInputEI800MillVseries(n);
                        return GetInputT1006Mill(n);
                    }
                    if (fGeminus) return GetInputT1006Geminus(n);
                    if (fVseries) return GetInputStdVseries(n);
                    return GetInputT1006(n);
                // A board type with no case here maps every input to 0.
                default:
                    break;
            }
            return 0;
        }




        /// <summary>
        /// Conversione tra I/O logico e I/O fisico, generalmente non viene usato e viene mascherato. Il kit di sviluppo
        /// (interfaccia beldenoISO) mette a disposizione una funzione di lettura dell'input mediante un solo byte per 
        /// verificare lo stato di input nella pagina dei settaggi, dove viene messo a disposizione un solo byte.
        /// Il laboratorio di assistenza conosce il numero dell'input fisico ed individua il numero logico da inserire
        /// come comando da mandare ad beldenoISO.
        /// </summary>
        /// <param name="n"></param>
        /// <returns>nimero dell'input logico o 0 di errore.</returns>
        public static byte GetOutputT1110(byte n)
        {
            // As with the input tables, 0 means the physical output has no logical counterpart.
            switch (n)
            {

                // QXA   Pneumatico 1
                case 1:
                    return 1;
                // QXD   Abilitazione driver motori verdi     
                case 3:
                    return 2;
                //QY.4   Solenoide opzionale 1           
                case 13:
                    return 3;
                // QY.5   Solenoide opzionale 2 
                case 14:
                    return 4;
                // QXB   Pneumatico 2   
                case 2:
                    return 5;
                // QXC   Colonna luce verde  
                case 4:
                    return 6;
                // QXE   Colonna luce rossa
                case 5:
                    return 7;
                // QYA   Segnalazione raggiungimento 90%
                case 24:
                    return 11;
                // QYB   Comando contatore orario
                case 25:
                    return 12;
                // QYC   I&G - Comando induttivo
                case 26:
                    return 13;
                // QYD   Comando spruzzo aria 
                case 27:
                    return 14;
                // QZD   Ausiliario 4
                case 28:
                    return 17;
                // QZE   Ausiliario 5
                case 29:
                    return 18;
                // QZH   Abilitazione dispositivi asserviti dal gestore 
                case 32:
                    return 16;
                default:
                    break;
            }
            return 0;
        }


        /// <summary>
        /// Conversione tra I/O logico e I/O fisico, generalmente non viene usato e viene mascherato. Il kit di sviluppo
        /// (interfaccia beldenoISO) mette a disposizione una funzione di lettura dell'input mediante un solo byte per 
        /// verificare lo stato di input nella pagina dei settaggi, dove viene messo a disposizione un solo byte.
        /// Il laboratorio di assistenza conosce il numero dell'input fisico ed individua il numero logico da inserire
        /// come comando da mandare ad beldenoISO.
        /// </summary>
        /// <param name="n"></param>
        /// <returns>nimero dell'input logico o 0 di errore.</returns>
        public static byte GetOutputT1006(byte n)
        {
            switch (n)
            {

                // QXA   Pneumatico 1
                case 1:
                    return 1;
                // QXD   Abilitazione driver motori verdi     
                case 3:
                    return 2;
                //QY.4   Solenoide opzionale 1           
                case 13:
                    return 3;
                // QY.5   Solenoide opzionale 2 
                case 14:
                    return 4;
                // QXB   Pneumatico 2   
                case 2:
                    return 5;
                // QXC   Colonna luce verde  
                case 4:
                    return 6;
                // QXE   Colonna luce rossa
                case 5:
                    return 7;
                // QYA   Segnalazione raggiungimento 90%
                case 24:
                    return 11;
                // QYB   Comando contatore orario
                case 25:
                    return 12;
                // QYC   I&G - Comando induttivo
                case 26:
                    return 13;
                // QYD   Comando spruzzo aria 
                case 27:
                    return 14;
                // QZD   Ausiliario 4
                case 28:
                    return 17;
                // QZE   Ausiliario 5
                case 29:
                    return 18;
                // QZH   Abilitazione dispositivi asserviti dal gestore 
                case 32:
                    return 16;
                default:
                    break;
            }
            return 0;
        }


        /// <summary>
        /// In this table most logical numbers equal the physical ones, unlike in GetOutputT1006.
        /// </summary>
        public static byte GetOutputStdVseries(byte n)
        {
            switch (n)
            {

                // QXA   Pneumatico 1
                case 1:
                    return 1;
                // QXD   Abilitazione driver motori verdi     
                case 3:
                    return 3;
                //QY.4   Solenoide opzionale 1           
                case 13:
                    return 13;
                // QXB   Pneumatico 2   
                case 2:
                    return 2;
                // QXC   Colonna luce verde  
                case 4:
                    return 4;
                // QXE   Colonna luce rossa
                case 5:
                    return 5;

                // QZH   Abilitazione dispositivi asserviti dal gestore 
                case 32:
                    return 8;
                // QYM   G.1.3
                case 46:
                    return 16;
                // QYC   G2.1
                case 34:
                    return 10;
                default:
                    break;
            }
            return 0;
        }


        public static byte GetOutputT1110Sys(byte n)
        {
            switch (n)
            {

                // QXA   Pneumatico 1
                case 1:
                    return 1;
                // QXB  Pneumatico 2
                case 2:
                    return 2;
                // QXD   Abilitazione driver
                case 3:
                    return 3;
                // QXE   Colonna luce
                case 4:
                    return 4;
                // QXF   Contatore orario          
                case 5:
                    return 5;
                // QY0   Solenoide opzionale 1
                case 6:
                    return 6;
                // QY1   Solenoide opzionale 2
                case 7:
                    return 7;
                // QY2   I&G induttivo                  
                case 8:
                    return 8;
                // QY3   Spruzzo aria                  
                case 9:
                    return 9;
                // QY4   Solenoide opzionale 3                  
                case 10:
                    return 10;
                // QY5   Solenoide opzionale 4                  
                case 11:
                    return 11;
                // QY6   Abilitazione controllo via seriale                 
                case 12:
                    return 12;
                // QZ0   Ausiliario 1                
                case 16:
                    return 16;
                // QZ1   Ausiliario 2                 
                case 17:
                    return 17;
                // QZ2   Ausiliario 3                
                case 18:
                    return 18;
                // Physical 31 maps to statOutputMax rather than to a fixed number, so its logical
                // number follows that limit.
                case 31:
                    return statOutputMax;
                default:
                    return 0;
            }
        }


        public static byte GetOutputT1006Sys(byte n)
        {
            switch (n)
            {
                // QX0   Pneumatico 1
                case 1:
                    return 1;
                // QX1   Pneumatico 2
                case 2:
                    return 2;
                // QX2   Abilitazione driver
                case 3:
                    return 3;
                // QX3   Colonna luce
                case 4:
                    return 4;
                // QX4   Contatore orario
                case 5:
                    return 5;
                // QY0   Solenoide opzionale 1
                case 6:
                    return 6;
                // QY1   Solenoide opzionale 2
                case 7:
                    return 7;
                // QY2   I&G induttivo
                case 8:
                    return 8;
                // QY3   Spruzzo aria
                case 9:
                    return 9;
                // QY4   Solenoide opzionale 3
                case 10:
                    return 10;
                // QY5   Solenoide opzionale 4
                case 11:
                    return 11;
                // QY6   Abilitazione controllo via seriale
                case 12:
                    return 12;
                // QZ0   Ausiliario 1
                case 16:
                    return 16;
                // QZ1   Ausiliario 2
                case 17:
                    return 17;
                // QZ2   Ausiliario 3
                case 18:
                    return 18;
                // Like the T1110 system table, physical 31 resolves to statOutputMax.
                case 31:
                    return statOutputMax;
                // QYB   Comando contatore orario
                case 19:
                    return 13;
                // QYB   Comando contatore orario
                case 41:
                    return 14;
                // QYB   Comando contatore orario
                case 39:
                    return 15;
                // QYA   Segnalazione raggiungimento 90%  (UP3)
                case 44:
                    return 19;
                // QYA   Segnalazione raggiungimento 90%  (UP4)
                case 45:
                    return 20;

                // Stato I/O PLC (UP5)
                case 32:
                    return 14;
                // Inversione rotazione (UP6)
                case 14:
                    return 22;
                // Attivo se non arresto o normale (n.c.) (UP7)
                case 47:
                    return 21;

                default:
                    return 0;
            }
        }

        /// <summary>
        /// Mill output table. Cases that only break, and every other number, fall through to 0, so
        /// those outputs deliberately have no mapping.
        /// </summary>
        public static byte GetOutputT1006Mill(byte n)
        {
            switch (n)
            {
                // E/Y0   Raggruppamento ausiliari operatore I3-I4-I5-I6  
                case 1:
                    return 1;
                // E/Y1   Raggruppamento ausiliari operatore I7-I8-I9-I10 
                case 2:
                    return 2;
                // E/Y2   Raggruppamento ausiliari operatore I11-I12-I13-I14
                case 3:
                    return 3;
                // E/Y3   Contatore orario     
                case 4:
                    return 4;
                // E/Y4   Freccia senso rotazione robot    
                case 5:
                    return 5;
                // E/Y5   Luce robot chiusura porta robot    	
                case 6:
                    return 6;
                // E/Y8   Ausiliario I17     
                case 32:
                    return 8;
                // E/Y9   Luce robot rotazione volano I18     
                case 33:
                    return 9;
                // E/Y10   Ausiliario I19              
                case 34:
                    return 10;
                // E/Y11  Luce robot cilindri I20     
                case 35:
                    return 11;
                // E/Y12   Pneumatico robot I21
                case 36:
                    return 12;
                // E/Y14   Tappo Volano minuteria
                case 37:
                    return 14;
                // E/Y13   Solenoide opzionale 
                case 13:
                    return 13;
                // E/Y15   Avviso Pulire pinza
                case 38:
                    return 15;
                // E/Y16   Uscite Mxxxx 
                case 46:
                    return 16;

                case 7:
                    break;
                case 8:
                    break;
                case 9:
                    break;
                case 10:
                    break;
                case 11:
                    break;
                case 12:
                    break;
                case 39:
                    break;
                case 40:
                    break;
                case 41:
                    break;
                case 42:
                    break;
                case 43:
                    break;
                case 44:
                    break;
                case 45:
                    break;
                default:
                    break;
            }
            return 0;
        }




        /// <summary>
        /// This switch has no default, so unlisted numbers reach the final return 0.
        /// </summary>
        public static byte GetOutputT1006Geminus(byte n)
        {
            switch (n)
            {
                // QXA   Pneumatico 1
                case 1:
                    return 1;
                // QXD   Abilitazione driver
                case 3:
                    return 2;
                // QY3   Solenoide opzionale 
                case 13:
                    return 3;
                // QY4   Solenoide opzionale 2 
                case 14:
                    return 4;
                // QXB   Pneumatico 2 
                case 2:
                    return 5;
                // QXC   Colonna luce
                case 4:
                    return 6;
                // QXE   Conto pezzi           
                case 5:
                    return 7;
                // QY9   Tacca su Albero mandrino 
                case 40:
                    return 9;
                // QY8   Rilascio volano + conta pezzi 
                case 39:
                    return 8;
                // QZ4   Abilitazione aria pressione stampo 
                case 41:
                    return 16;

                case 42:
                    return 14;
                // QZ5   Inviluppo percorso utensile
                case 43:
                    return 15;
                // QYC   Diametro testa maggiore
                case 26:
                    return 12;
                // QYD  Diametro testa minore
                case 27:
                    return 13;
                // QZH   Abilitazione dispositivi asserviti dal gestore 
                case 32:
                    return 16;

            }
            return 0;
        }

        /// <summary>
        /// Conversione tra I/O logico e I/O fisico, generalmente non viene usato e viene mascherato. Il kit di sviluppo
        /// (interfaccia beldenoISO) mette a disposizione una funzione di lettura dell'input mediante un solo byte per 
        /// verificare lo stato di input nella pagina dei settaggi, dove viene messo a disposizione un solo byte.
        /// Il laboratorio di assistenza conosce il numero dell'input fisico ed individua il numero logico da inserire
        /// come comando da mandare ad beldenoISO.
        /// </summary>
        /// <param name="n"></param>
        /// <returns>nimero dell'input logico o 0 di errore.</returns>
        public static byte Output2Output(uint n) { return Output2Output((byte)n); }

        public static byte Output2Output(byte n)
        {
            // Output tables are chosen in the same flag order as Input2Input, with fSistema first.
            // For outputs, however, fFresa does not look at fVseries.
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110   
                    if (fSistema) return GetOutputT1110Sys(n);
                    return GetOutputT1110(n);

                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                    if (fSistema) return GetOutputT1006Sys(n);
                    if (fFresa) return GetOutputT1006Mill(n);
                    if (fGeminus) return GetOutputT1006Geminus(n);
                    if (fVseries) return GetOutputStdVseries(n);
                    return GetOutputT1006(n);
                default:
                    break;
            }
            return 0;
        }



        /// <summary>
        /// Logical inputs are 1-based, and each byte of the input image holds eight of them:
        /// logical n is bit (n-1) mod 8 of byte (n-1)/8. For example, n = 11 reads bit 2 of inp[1].
        /// Zero is not a valid input, so it returns false.
        /// </summary>
        public static bool ReadInput(byte n)
        {
            if (n == 0) return false;
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110   
                    // On T1110, inputs above 16 live on the expansion board and are renumbered
                    // from 1. For example, n = 20 becomes 4 and reads bit 3 of inpexpIO1[0].
                    if (n > 16)
                    {
                        n -= 16;
                        if (n > 8) return (inpexpIO1[1] >> (n - 8 - 1) & 1) == 1;
                        return (inpexpIO1[0] >> (n - 1) & 1) == 1;
                    }
                    if (n > 8) return (inp[1] >> (n - 8 - 1) & 1) == 1;
                    return (inp[0] >> (n - 1) & 1) == 1;

                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP               
                    // On T1006/EI0400, inputs span up to four bytes, which covers logical 1 to 32.
                    if (n > 24) return (inp[3] >> (n - 24 - 1) & 1) == 1;
                    if (n > 16) return (inp[2] >> (n - 16 - 1) & 1) == 1;
                    if (n > 8) return (inp[1] >> (n - 8 - 1) & 1) == 1;
                    return (inp[0] >> (n - 1) & 1) == 1;
                default:
                    break;
            }
            return false;
        }


        /// <summary>
        /// Falling-edge detector. It returns true exactly once, on the first call after the input
        /// goes low having been seen high; while the input is high it returns false. It shares
        /// inp_hold with the pulse readers, so mixing them on one input makes each consume the
        /// other's edge.
        /// </summary>
        public static bool ReadInputDW(byte n)
        {
            if (ReadInput(n))
            {
                inp_hold[n] = true;
                return false;
            }
            else
            {
                // ReadInput is false on this branch, so only the stored hold decides the result.
                bool ret = !ReadInput(n) && inp_hold[n];
                inp_hold[n] = false;
                return ret;

            }
        }


        /// <summary>
        /// Rising-edge detector. It returns true on the first call that sees the input high, and
        /// stays false until ReadInputPulseOff or ReadInputDW clears the hold.
        /// </summary>
        public static bool ReadInputPulseOn(byte n)
        {
            if (ReadInput(n) && !inp_hold[n])
            {
                inp_hold[n] = true;
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Falling-edge detector counterpart to ReadInputPulseOn. It clears the hold so that the
        /// next rising edge can be reported.
        /// </summary>
        public static bool ReadInputPulseOff(byte n)
        {
            if (!ReadInput(n) && inp_hold[n])
            {
                inp_hold[n] = false;
                return true;
            }
            else return false;
        }

        // Lettura Output  
        public static bool ReadOutput(byte n)
        {
            // Uses the same 1-based bit layout as ReadInput. Any n above statOutputMax reads as
            // false, without touching the image.
            if (n == 0) return false;
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110   
                    if (n > 16)
                    {
                        if (n > statOutputMax) return false;
                        // Expansion outputs on T1110 are renumbered from 1 after the limit check,
                        // so the check is made on the logical number.
                        n -= 16;

                        if (n > 8) return (outpexpIO1[1] >> (n - 8 - 1) & 1) == 1;
                        return (outpexpIO1[0] >> (n - 1) & 1) == 1;
                    }

                    if (n > 8) return (outp[1] >> (n - 8 - 1) & 1) == 1;
                    return (outp[0] >> (n - 1) & 1) == 1;

                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP              
                    if (n > statOutputMax) return false;

                    if (n > 24) return (outp[3] >> (n - 24 - 1) & 1) == 1;
                    if (n > 16) return (outp[2] >> (n - 16 - 1) & 1) == 1;
                    if (n > 8) return (outp[1] >> (n - 8 - 1) & 1) == 1;
                    return (outp[0] >> (n - 1) & 1) == 1;
                default:
                    break;
            }
            return false;
        }

        // Lettura Pulse Output  
        public static bool ReadOutputPulseOn(byte n)
        {
            // Rising-edge detector on an output. It uses out_hold, which is separate from the
            // input holds.
            if (ReadOutput(n) && !out_hold[n])
            {
                out_hold[n] = true;
                return true;
            }
            else return false;
        }


        public static bool ReadOutputPulseOff(byte n)
        {
            if (!ReadOutput(n) && out_hold[n])
            {
                out_hold[n] = false;
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Writes only when the output is currently off, so repeated calls do not resend the
        /// command. The index passed to SetOutput is 0-based, so logical n becomes n-1.
        /// </summary>
        public static void SetOut(byte n)
        {
            if (n == 0) return;
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110  
                    if (n > 16)
                    {
                        if (!ReadOutput(n))
                        {
                            // Expansion outputs on T1110 go to the expansion handle, renumbered
                            // from 1. For example, logical 18 becomes bit 1 on h_expIO1.
                            n -= 16;
                            SetOutput(h_expIO1, (ushort)(n - 1), true);
                        }
                    }
                    else
                    {
                        if (!ReadOutput(n))
                        {
                            SetOutput(h1, (ushort)(n - 1), true);
                        }
                    }
                    break;
                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                    if (!ReadOutput(n))
                    {
                        SetOutput(h1, (ushort)(n - 1), true);
                    }
                    break;
                default:
                    break;
            }
        }


        /// <summary>
        /// Mirror of SetOut: it writes false only when the output currently reads on.
        /// </summary>
        public static void ResetOut(byte n)
        {
            if (n == 0) return;
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110     
                    if (n > 16)
                    {
                        if (ReadOutput(n))
                        {
                            n -= 16;
                            SetOutput(h_expIO1, (ushort)(n - 1), false);
                        }
                    }
                    else
                    {
                        if (ReadOutput(n))
                        {
                            SetOutput(h1, (ushort)(n - 1), false);
                        }
                    }
                    break;
                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                    if (ReadOutput(n))
                    {
                        SetOutput(h1, (ushort)(n - 1), false);
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Always writes the inverse of the current state, with no check that the output exists. It
        /// uses the same numbering as SetOut.
        /// </summary>
        public static void TogleOut(byte n)
        {
            if (n == 0) return;
            switch (board)
            {
                case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110     
                    if (n > 16)
                        SetOutput(h_expIO1, (ushort)(n - 16 - 1), !ReadOutput(n));
                    else
                        SetOutput(h1, (ushort)(n - 1), !ReadOutput(n));
                    break;
                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                    SetOutput(h1, (ushort)(n - 1), !ReadOutput(n));
                    break;
                default:
                    break;
            }
        }


		/// <summary>
		/// Returns whichever target is nearer to the real value. On a tie it returns Qdest2.
		/// </summary>
		public static float GetAQuotaC(float Qreal, float Qdest1, float Qdest2)
        {
            if (Math.Abs(Qreal - Qdest1) < Math.Abs(Qreal - Qdest2))
                return Qdest1;
            return Qdest2;
        }
           

        /// <summary>
        /// The comparison is strict, so a difference equal to toll is out of tolerance. A toll of
        /// zero or less never passes.
        /// </summary>
        public static bool GetAInTolEx(float Qreal, float Qdest, float toll)
        {
            if (Math.Abs(Qreal - Qdest) < toll)
                return true;
            return false;
        }          

        /// <summary>
        /// Fills the fixed alarm and input label tables by index. Code that displays alarms indexes
        /// these arrays directly, so each position must keep its meaning.
        /// </summary>
        public static void InitEra()
        {
            AlmStrCentrale[0] = "Nessuno";
            AlmStrCentrale[1] = "Configurazione ";
            AlmStrCentrale[2] = "Catena emergenze ";
            AlmStrCentrale[3] = "Disconnessione scheda asse ";
            AlmStrCentrale[4] = "Errore interno gestione DMA ";
            AlmStrCentrale[5] = "Errore colloquio su linea ";
            AlmStrCentrale[6] = "Free";
            AlmStrCentrale[7] = "Free";
            AlmStrCentrale[8] = "Free";
            AlmStrCentrale[9] = "Free";
            AlmStrCentrale[10] = "Free";
            AlmStrCentrale[11] = "Fault ";
            AlmStrCentrale[12] = "Raggiunto limite corsa ";
            AlmStrCentrale[13] = "Raggiunto limite pilotaggio ";
            AlmStrCentrale[14] = "Raggiunto limite inseguimento ";
            AlmStrCentrale[15] = "Perdita tolleranza posizione ";
            AlmStrCentrale[16] = "Errore comando posizionamento ";
            AlmStrConfig[0] = "Parametri";
            AlmStrConfig[1] = "User";
            AlmStrConfig[2] = "PLC";
            AlmCanale[0] = "USB";
            AlmCanale[1] = "Ethernet";
            AlmCanale[2] = "CAN";
            AlmCanale[3] = "RS485_1";
            AlmCanale[4] = "RS485_2";
            AlmCanale[5] = "RS232";
            AlmFault[0] = "Azionamento";
            AlmFault[1] = "Encoder";
            AlmFault[2] = "Azionamento/Encoder";
            AlmLimit[0] = "Hardware";
            AlmLimit[1] = "Software";
            AlmLimit[2] = "Hw / Sw";

            TextInput[0] = "Emergenza Fungo";
            TextInput[1] = "Abilitazione K1";
            TextInput[2] = "Allarme Mandrino";
            TextInput[3] = "Protezione Porta";
            TextInput[4] = "Freq.OK";
            TextInput[5] = "Zero Asse Z";
            TextInput[6] = "Zero Asse X";
            TextInput[7] = "Zero Asse Y";
            TextInput[8] = "Start";
            TextInput[9] = "Stop";
            TextInput[10] = "--------";
            TextInput[11] = "--------";
            TextInput[12] = "--------";
            TextInput[13] = "--------";
            TextInput[14] = "--------";
            TextInput[15] = "--------";

        }


        /// <summary>
        /// Only a positive key changes anything. key + 48 is the ASCII code of the digit, so key 3
        /// writes 51, which is '3'; this gives a single digit only for keys 1 to 9.
        /// </summary>
        public static void SetHardware(int key)
        {
            if (key>0)
            {
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX),(byte)(key + 48));
                // The remaining suffix bytes are zeroed so that no character from an earlier,
                // longer suffix survives.
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_1),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_2),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_3),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_4),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_5),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_6),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_7),0);
                PLCSetMem(h1, Mem2Mem(plcMem.M_CONFIG_SUFFIX_8),0);
                // The change bit is set only after every suffix byte has been written, so the new
                // configuration is complete when it is flagged.
                PLCSetBit(h1, Bit2Bit(plcBit.B_CONFIG_CHANGE));
               
            }


        }



        /// <summary>
        /// Records one turret command flag and sends the highest-priority set command to the
        /// controller. It returns false, without changing anything, unless fSistema is set. cmd
        /// must be a valid index into cmdTorretta.
        /// </summary>
        public static unsafe bool SetTorretta(Int16 cmd,bool stato)
        {
            int data = 0;
            if (!fSistema) return false;
            cmdTorretta[cmd] = stato;
            // Command 0 clears all twenty flags and leaves data at 0, so the controller receives
            // 0.
            if (cmdTorretta[0])
            {
                data = 0;
                for (int x = 0; x < 20; x++) cmdTorretta[x] = false;
            }
            // Command 17 is not sent itself; it clears itself together with commands 1, 2, 4 and
            // 10.
            if (cmdTorretta[17])
            {
                cmdTorretta[17] = false;
                cmdTorretta[4] = false;
                cmdTorretta[4] = false;
                cmdTorretta[2] = false;
                cmdTorretta[10] = false;
                cmdTorretta[4] = false;
                cmdTorretta[1] = false;
                cmdTorretta[1] = false;
                
            }
            // Priority order: the first set flag in this chain wins, and later flags are ignored
            // while it remains set. With no flag set, data stays 0.
            if (cmdTorretta[1]) data = 1;
            else if (cmdTorretta[9]) data = 9;
            else if (cmdTorretta[2]) data = 2;
            else if (cmdTorretta[10]) data = 10;
            else if (cmdTorretta[4]) data = 4;
            else if (cmdTorretta[12]) data = 12;
            else if (cmdTorretta[11]) data = 11;
            else if (cmdTorretta[3]) data = 3;
            else if (cmdTorretta[8]) data = 8;
            else if (cmdTorretta[7]) data = 7;
            else if (cmdTorretta[6]) data = 6;
            else if (cmdTorretta[5]) data = 5;
            else if (cmdTorretta[16]) data = 16;
            else if (cmdTorretta[15]) data = 15;
            else if (cmdTorretta[14]) data = 14;
            else if (cmdTorretta[13]) data = 13;
            // A value is sent only when it differs from the last one sent, so unchanged states
            // cause no traffic.
            if (data != cmdTorrettaOld)
            {
                cmdTorrettaOld = data;
                switch (board)
                {
                    case TBoardType.BOARDTYPE_T1110: // BOARDTYPE_T1110    
                        // T1110 expects the 4-byte word in reversed byte order. The other boards
                        // take it as is, at a different user address.
                        data = ReverseBytes(data);
                        SetDataUser(h1, &data, 0x2CEC, 4);
                        break;
                    case TBoardType.BOARDTYPE_T1100_6_EXT_IP:// BOARDTYPE_T1100_6_EXT_IP
                    case TBoardType.BOARDTYPE_EI0400_EXT_IP:// BOARDTYPE_EI0400_EXT_IP                
                        SetDataUser(h1, &data, 0x10810000, 4);
                        break;
                    default:
                        break;
                }
            }
            return true;
        }
        #region "STAT"
        /// <summary>
        /// The INI section is today's short date string, so it depends on the current culture's
        /// date format. A missing or unparsable key loads as 0.
        /// </summary>
        public static void LoadStat()
        {
            string dati = DateTime.Now.ToShortDateString();
            if (!int.TryParse(pINI_STAT.ReadKey(dati, "Count"), out statistiche.workCounter)) statistiche.workCounter = 0;
            if (!long.TryParse(pINI_STAT.ReadKey(dati, "Time"), out statistiche.workTime)) statistiche.workTime = 0;
            if (!long.TryParse(pINI_STAT.ReadKey(dati, "Work X"), out statistiche.workX)) statistiche.workX = 0;
            if (!long.TryParse(pINI_STAT.ReadKey(dati, "Work Y"), out statistiche.workY)) statistiche.workY = 0;
            if (!long.TryParse(pINI_STAT.ReadKey(dati, "Work Z"), out statistiche.workZ)) statistiche.workZ = 0;
            if (!long.TryParse(pINI_STAT.ReadKey(dati, "Work W"), out statistiche.workW)) statistiche.workW = 0;
        }

        /// <summary>
        /// Writes into today's section. A section written under another date format would not be
        /// read back by LoadStat.
        /// </summary>
        public static void SaveStat()
        {
            string dati = DateTime.Now.ToShortDateString();
            pINI_STAT.WriteFile(dati, "Count", statistiche.workCounter.ToString());
            pINI_STAT.WriteFile(dati, "Time", statistiche.workTime.ToString());                                  
            pINI_STAT.WriteFile(dati, "Work X", statistiche.workX.ToString());
            pINI_STAT.WriteFile(dati, "Work Y", statistiche.workY.ToString());
            pINI_STAT.WriteFile(dati, "Work Z", statistiche.workZ.ToString());
            pINI_STAT.WriteFile(dati, "Work W", statistiche.workW.ToString());
        }

       /// <summary>
       /// Rebuilds the daily list from the CSV file. lastday starts as a value no date contains, so
       /// a missing, empty or header-only file falls into the new-day branch. The empty catch
       /// absorbs the read error, the RemoveAt on an empty list, and the index -1 on a header-only
       /// list.
       /// </summary>
       public static void LoadListStat(string path)
        {
            string lastday = "qq";
            statisticheList.Clear();
            try
            {
                statisticheList.AddRange(File.ReadAllLines(path));
                // The first line is the header; it is dropped so that the list holds only data
                // rows.
                statisticheList.RemoveAt(0);
                lastday = statisticheList[statisticheList.Count - 1].Split(',')[0];
            }
            catch{ }

            // A match means the last row is today's. Its counters are resumed, and the row is
            // removed because SaveListStat appends a fresh one for today.
            if (DateTime.Now.ToShortDateString().Contains(lastday))
            {
                ReportCmd("LoadStatisticList:Stesso Giorno " + DateTime.Now.ToShortDateString() + " - " + lastday, true);

                statistiche.startStop = false;
                string[] linea = statisticheList[statisticheList.Count - 1].Split(',');
                // Column 0 is the date. Eleven numeric fields follow, then statOutputMax output
                // counters, and any unparsable field loads as 0. A row with fewer columns throws,
                // because nothing here catches it.
                int y = 1;
                if (!int.TryParse(linea[y++].Trim(), out statistiche.workCounter)) statistiche.workCounter = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workTime)) statistiche.workTime = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workXY_T1)) statistiche.workXY_T1 = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workXY_T2)) statistiche.workXY_T2 = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workX)) statistiche.workX = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workY)) statistiche.workY = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workZ)) statistiche.workZ = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workW)) statistiche.workW = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workU)) statistiche.workU = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workV)) statistiche.workV = 0;
                if (!long.TryParse(linea[y++].Trim(), out statistiche.workC)) statistiche.workC = 0;
                for (int i = y; i < (y+statOutputMax); i++) if (!int.TryParse(linea[i].Trim(), out statistiche.outputOnOffCounter[i-y])) statistiche.outputOnOffCounter[i-y]= 0; 
                statAppend = true;
                // Removing today's row keeps SaveListStat from writing it twice.
                statisticheList.RemoveAt(statisticheList.Count - 1);
            }
            else
            {
                // A new day resets every counter. The old rows stay in the list and are rewritten
                // on the next save.
                ReportCmd("LoadStatisticList:Nuovo Giorno " + DateTime.Now.ToShortDateString() + " - " + lastday, true);

                statistiche.startStop = false;
                statistiche.workCounter = 0;
                statistiche.workTime = 0;                
                statistiche.workXY_T1 = 0;
                statistiche.workXY_T2 = 0;
                statistiche.workX = 0;
                statistiche.workY = 0;
                statistiche.workZ = 0;
                statistiche.workW = 0;
                statistiche.workU = 0;
                statistiche.workV = 0;
                statistiche.workC = 0;
                for (int i = 0; i < statOutputMax; i++) statistiche.outputOnOffCounter[i] = 0;
                statAppend = false;
            }
        }
        /// <summary>
        /// Deletes and rewrites the file: the header, then the earlier days' rows, then today's row
        /// built from the current counters.
        /// </summary>
        public static void SaveListStat(string path)
        {
            if (System.IO.File.Exists(path)) System.IO.File.Delete(path);

            statisticheList.Insert(0, "date," +
                    "Count," +
                    "Time," +
                    "WorkT1," +
                    "WorkT2," +
                    "WorkX," +
                    "WorkY," +
                    "WorkZ," +
                    "WorkW," +
                    "WorkU," +
                    "WorkV," +
                    "WorkC," +
                    "Out1," +
                    "Out2," +
                    "Out3," +
                    "Out4," +
                    "Out5," +
                    "Out6," +
                    "Out7," +
                    "Out8," +
                    "Out9," +
                    "Out10," +
                    "Out11," +
                    "Out12," +
                    "Out13," +
                    "Out14," +
                    "Out15," +
                    "Out16," +
                    "Out17," +
                    "Out18," +
                    "Out19," +
                    "Out20," +
                    "Out21," +
                    "Out22," +
                    "Out23," +
                    "Out24," +
                    "Out25," +
                    "Out26," +
                    "Out27," +
                    "Out28," +
                    "Out29," +
                    "Out30," +
                    "Out31," +
                    "Out32");
            // The header was just inserted, so Count is at least 1 here and the file is always
            // rewritten.
            if (statisticheList.Count > 0) System.IO.File.WriteAllLines(path, statisticheList.ToArray());
            // The header is removed again so that the in-memory list keeps holding data rows only.
            statisticheList.RemoveAt(0);
            string fileLine = DateTime.Now.ToShortDateString() + "," +
               statistiche.workCounter.ToString() + "," +
               statistiche.workTime.ToString() + "," +
               statistiche.workXY_T1.ToString() + "," +
               statistiche.workXY_T2.ToString() + "," +
               statistiche.workX.ToString() + "," +
               statistiche.workY.ToString() + "," +
               statistiche.workZ.ToString() + "," +
               statistiche.workW.ToString() + "," +
               statistiche.workU.ToString() + "," +
               statistiche.workV.ToString() + "," +
               statistiche.workC.ToString() + ",";
            // Every field, including the last counter, is followed by a comma, so each row ends
            // with an empty trailing column.
            for (int i = 0; i < statOutputMax; i++) fileLine = fileLine + statistiche.outputOnOffCounter[i].ToString() + ",";
            fileLine = fileLine + Environment.NewLine;
            File.AppendAllText(path, fileLine);

        }
        /// <summary>
        /// Resets the single-session counters to zero. path is not read.
        /// </summary>
        public static void LoadListStatSingle(string path)
        {
            statisticheSingle.startStop = false;
            statisticheSingle.workCounter = 0;
            statisticheSingle.workTime = 0;
            statisticheSingle.workXY_T1 = 0;
            statisticheSingle.workXY_T2 = 0;
            statisticheSingle.workX = 0;
            statisticheSingle.workY = 0;
            statisticheSingle.workZ = 0;
            statisticheSingle.workW = 0;
            statisticheSingle.workU = 0;
            statisticheSingle.workV = 0;
            statisticheSingle.workC = 0;
            for (int i = 0; i < statOutputMax; i++) statisticheSingle.outputOnOffCounter[i] = 0;
            statAppend = false;
        }
       
        /// <summary>
        /// Replaces the file with one header and one row for the current session, then zeroes the
        /// session counters. The next save therefore starts from zero.
        /// </summary>
        public static void SaveListStatSingle(string path)
        {
            if (File.Exists(path)) System.IO.File.Delete(path);

            string fileLine = "date," +
                    "Count," +
                    "Time," +
                    "WorkT1," +
                    "WorkT2," +
                    "WorkX," +
                    "WorkY," +
                    "WorkZ," +
                    "WorkW," +
                    "WorkU," +
                    "WorkV," +
                    "WorkC," +
                    "Out1," +
                    "Out2," +
                    "Out3," +
                    "Out4," +
                    "Out5," +
                    "Out6," +
                    "Out7," +
                    "Out8," +
                    "Out9," +
                    "Out10," +
                    "Out11," +
                    "Out12," +
                    "Out13," +
                    "Out14," +
                    "Out15," +
                    "Out16," +
                    "Out17," +
                    "Out18," +
                    "Out19," +
                    "Out20," +
                    "Out21," +
                    "Out22," +
                    "Out23," +
                    "Out24," +
                    "Out25," +
                    "Out26," +
                    "Out27," +
                    "Out28," +
                    "Out29," +
                    "Out30," +
                    "Out31," +
                    "Out32";
            fileLine = fileLine + Environment.NewLine;
            File.AppendAllText(path, fileLine);
            fileLine = DateTime.Now.ToShortDateString() + "," +
                statisticheSingle.workCounter.ToString() + "," +
                statisticheSingle.workTime.ToString() + "," +
                statisticheSingle.workXY_T1.ToString() + "," +
                statisticheSingle.workXY_T2.ToString() + "," +
                statisticheSingle.workX.ToString() + "," +
                statisticheSingle.workY.ToString() + "," +
                statisticheSingle.workZ.ToString() + "," +
                statisticheSingle.workW.ToString() + "," +
                statisticheSingle.workU.ToString() + "," +
                statisticheSingle.workV.ToString() + "," +
                statisticheSingle.workC.ToString() + ",";
            for (int i = 0; i < statOutputMax; i++) fileLine = fileLine + statisticheSingle.outputOnOffCounter[i].ToString() + ",";
            fileLine = fileLine + Environment.NewLine;
            File.AppendAllText(path, fileLine);

            LoadListStatSingle(STATISTICFILECSVSINGLE);
        }
        #endregion
        public static string GetVer()
        {
            return Versioni;
        }

	}

	
    
	
}
