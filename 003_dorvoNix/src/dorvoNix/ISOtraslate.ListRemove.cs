/*
 * Takes the first command line queued in ListCmd, adapts it, and sends it to the controller
 * through SetIso; in file mode it is appended with an N line number to fileisodst instead. The
 * line is then removed from the queue. Before sending, the line may be dropped, an arc with an
 * out-of-range radius may become a G01, a trailing A value may be stripped and used to pick an XY
 * acceleration that is emitted as a G600 line, and feed and acceleration may be scaled down on
 * small arcs. When a tool offset is active, the end point is shifted by OffsetL/OffsetT rotated to
 * the move direction, and a G00 to the shifted start may be inserted first. State carried across
 * calls lives in fields: lastISO, the uncompensated and compensated positions (Xini/Xfine,
 * XCorreIni/XCorreFine, Zini/Zfine), fAccXY and beldenoISOClass.lastAccSet, so each call relies on
 * the previous call having left them for the line before.
 */
using System;
using System.Drawing;

namespace dorvoNix
{
public partial class ISOtraslate
        {
                /// <summary>
                /// Handles at most one queued line per call and returns true in every case except a
                /// failed controller send. On that failure the whole queue is cleared and false is
                /// returned. A caller drains the queue by calling this repeatedly while ListCmd has
                /// entries.
                /// </summary>
                public static bool ListRemove() //rimuove riga della lista e la invia al guardian
                {                        
                        bool Ok = true;
                        short i = 0;
                        int msgLen = 0;

                        string msg = string.Empty,
                               msg2 = string.Empty,
                                msg3 = string.Empty,
                                msg4 = string.Empty,
                                msg5 = string.Empty;

                    bool isArco=false;
                    double isRaggio = beldenoISOClass.m_RaggioMin;

                    // With nothing queued there is nothing to send, and the call counts as a
                    // success.
                    if (ListCmd.Count == 0) 
                        {
                        return true;
                        } //lista vuota
                        
                    // In emergency every pending line is discarded without being sent, not just
                    // the head, so nothing queued before the emergency can reach the controller
                    // afterwards.
                    if (beldenoISOClass.emergency) 
                        {
                        ListCmd.Clear();
                        return true;
                        }
                        
                    msg = "G600 X0.000 Y0.000" + Environment.NewLine;
                    msg = msg + "G04 F0.5" + Environment.NewLine;
                    msgLen = msg.Length;
                    msg = string.Empty;
                        
                    // Logs the raw head line before any rewriting, so the log shows what was
                    // queued and not what is finally sent.
                    beldenoISOClass.ReportCmd("ListRemove(): " + ListCmd[0],true);
                    
                    float valxini,valxfine,valyini,valyfine;                    
                    // The end point comes from the head line and the start point from lastISO, the
                    // last line this method accepted. For the first line after start-up, the start
                    // is whatever lastISO was initialised to.
                    ip_ConvRigaASCII_NUM(out valxfine, ListCmd[0],"X");
                    ip_ConvRigaASCII_NUM(out valyfine, ListCmd[0],"Y");
                    ip_ConvRigaASCII_NUM(out valxini, beldenoISOClass.lastISO,"X");
                    ip_ConvRigaASCII_NUM(out valyini, beldenoISOClass.lastISO,"Y");
                    // Two consecutive G01 lines ending within 0.01 on both X and Y count as a
                    // repeat. Control jumps straight to the RemoveAt at the end, so nothing is
                    // sent, lastISO is left unchanged, and no offset state moves.
                    if ((InToll(valxini,valxfine,0.01f))&&
                        (InToll(valyini,valyfine,0.01f))&&
                        (ListCmd[0].Contains("G01") && beldenoISOClass.lastISO.Contains("G01")))
                    {
                    //non eseguire
                    }
                    else
                    {
                    // lastISO is set before any rewriting of ListCmd[0], so the next call compares
                    // against the line as it was queued, with its A value and original radius
                    // still present.
                    if (beldenoISOClass.lastISO != ListCmd[0]) beldenoISOClass.lastISO = ListCmd[0];

                    // Arc branch. The acceleration part here does not compare the A value against
                    // a limit, unlike the G01 and G00 branches below; any A only triggers the
                    // reduced acceleration.
                    if (ListCmd[0].Contains("G02") || ListCmd[0].Contains("G03"))
                        {
                        
                        double tmpAccXY=1;
                        int indAccXY;
                        
                        // The test is a plain substring match for the letter A. The value is
                        // parsed from the character after A to the end of the line, so A has to be
                        // the last word. The Substring(0, indAccXY - 1) cut also drops the one
                        // character before A, normally the separating space.
                        if (ListCmd[0].Contains("A"))
                            {                                                        
                            indAccXY = ListCmd[0].IndexOf("A");
                            // The Replace swaps the line's decimal separator (nDecIn) for the one
                            // Double.Parse expects (nDecOut). Every formatted number below does
                            // the reverse swap before going back into a command line.
                            tmpAccXY = Double.Parse(ListCmd[0].Substring(indAccXY + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));                            
                            ListCmd[0] = ListCmd[0].Substring(0, indAccXY - 1) + Environment.NewLine;
                            
                            // The reduced acceleration is 1000 * coefficient / (60 *
                            // lastAcc[ASSEX]). The coefficient is CoeffAccM56 in speed mode and
                            // m_dRapp otherwise. For example, m_dRapp = 6 and lastAcc[ASSEX] = 50
                            // give 6000 / 3000 = 2. With lastAcc[ASSEX] at zero or below, fAccXY
                            // is left as it was.
                            if (lastAcc[ASSEX] > 0)
                                            {
                                if (beldenoISOClass.canSpeedMode()) //SPEED MODE canSpeedMode
                                    {
                                    fAccXY = 1000 * beldenoISOClass.CoeffAccM56 / (60 * lastAcc[ASSEX]);
                                    // Setting fAccXY to 0 when it equals lastAccSet means no G600
                                    // is emitted, because only a positive fAccXY produces one.
                                    // This avoids resending the acceleration the controller
                                    // already has.
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                else
                                    {
                                    //profili normali
                                    fAccXY = 1000 * (float)beldenoISOClass.m_dRapp / (60 * lastAcc[ASSEX]);
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                }
                            }

                        // The radius check is again a plain match for the letter R anywhere in the
                        // line. tmpAccXY is reused here to hold the signed radius.
                        if (ListCmd[0].Contains("R"))
                            {                                                        
                            int indR,indRend;
                            indR = ListCmd[0].IndexOf("R");
                            indRend = ListCmd[0].IndexOf(" ",indR);
                            // The slice runs from just after R up to and including the next space,
                            // and Double.Parse accepts the trailing space. An R word with no
                            // following space makes IndexOf return -1, and the Substring call then
                            // throws.
                            tmpAccXY = Double.Parse(ListCmd[0].Substring(indR + 1, indRend - indR).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));                            
                            isRaggio = Math.Abs(tmpAccXY);
                            // An arc with radius under 0.1 is removed from the queue without
                            // anything being sent. lastISO has already been updated to this line,
                            // so the next repeat check compares against it.
                            if (isRaggio < 0.1)
                                {
                                ListCmd.RemoveAt(0);
                                return true;
                                }
                            // isArco marks arcs tight enough (below m_RaggioMaxCorre) for the feed
                            // and acceleration reduction in the F section below. That reduction
                            // also needs tangential mode on and speed mode off.
                            if(isRaggio < beldenoISOClass.m_RaggioMaxCorre) isArco=true;
                            // Radii above m_RaggioMax always become a straight move. Radii below
                            // m_RaggioMinLimite become one only when speed mode is off and
                            // CheckIsFresa is false. The replacement keeps the end X and Y, so the
                            // tool reaches the same point along a chord.
                            if ((isRaggio > beldenoISOClass.m_RaggioMax) || ((isRaggio < beldenoISOClass.m_RaggioMinLimite)&&(!beldenoISOClass.SpeedMode())&&(!beldenoISOClass.CheckIsFresa())))
                                {
                                double xfineRleg, yfineRleg;
                                // X and Y are cut out the same way as R, from just after the
                                // letter to the next space, so both must be followed by a space in
                                // the arc line.
                                indR = ListCmd[0].IndexOf("X");
                                indRend = ListCmd[0].IndexOf(" ", indR);
                                xfineRleg = Double.Parse(ListCmd[0].Substring(indR + 1, indRend - indR).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                                indR = ListCmd[0].IndexOf("Y");
                                indRend = ListCmd[0].IndexOf(" ", indR);
                                yfineRleg = Double.Parse(ListCmd[0].Substring(indR + 1, indRend - indR).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                                float velFinRleg;
                                // ip_ConvRigaASCII_NUM returning 1 is taken as "the word was
                                // found". Only then is the feed copied into the new G01 line;
                                // otherwise the G01 is written without F.
                                if (ip_ConvRigaASCII_NUM(out velFinRleg, ListCmd[0], "F") == 1)
                                    {                                    
                                    // The rewritten line is a G01, so the F section below treats
                                    // it through the G01 feed rule rather than the arc rule. The
                                    // offset code also handles it as a G01.
                                    ListCmd[0] = "G01 X" + xfineRleg.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " Y" + yfineRleg.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " F" + velFinRleg.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                    }
                                else
                                    {                                    
                                    ListCmd[0] = "G01 X" + xfineRleg.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " Y" + yfineRleg.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn)  + Environment.NewLine;
                                    }
                                                                
                                }
                            
                            }
                        }
                        else
                        if (ListCmd[0].Contains("G01"))                                                 
                        {
                        double tmpAccXY=1;
                        int indAccXY;
                        
                        if (ListCmd[0].Contains("A"))
                            {
                                                        
                            indAccXY = ListCmd[0].IndexOf("A");
                            tmpAccXY = Double.Parse(ListCmd[0].Substring(indAccXY + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                            ListCmd[0] = ListCmd[0].Substring(0, indAccXY - 1) + Environment.NewLine;                            
                            // A values below m_G1Limit use the same reduced-acceleration formula
                            // as arcs. Values at or above it restore XYacc, subject to the tool
                            // check below.
                            if (tmpAccXY < beldenoISOClass.m_G1Limit)
                            {
                            if (lastAcc[ASSEX] > 0)
                                            {
                                float newAccXY;
                                if (beldenoISOClass.canSpeedMode()) //SPEED MODE canSpeedMode
                                    {
                                    newAccXY = 1000 * beldenoISOClass.CoeffAccM56 / (60 * lastAcc[ASSEX]);
                                    fAccXY = newAccXY;
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                else
                                    {
                                    //profili normali
                                    newAccXY = 1000 * (float)beldenoISOClass.m_dRapp / (60 * lastAcc[ASSEX]);
                                    fAccXY = newAccXY;
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                // Logs the previous acceleration, the computed one, and the one
                                // that will actually be emitted. The last is 0 when it matched
                                // lastAccSet.
                                beldenoISOClass.ReportCmd("** Modifico lastAcc < G1Limit****" + beldenoISOClass.lastAccSet.ToString() + " " + newAccXY.ToString() + " " + fAccXY.ToString(),true);
                                }
                            }
                            else
                            {
                            // XYacc is restored unless all three hold: fFresa is set, fTesta is
                            // non-zero, and the input mapped by Input2Input(34) reads false. In
                            // that one case fAccXY keeps whatever value it already had.
                            if (!((beldenoISOClass.fFresa && (beldenoISOClass.fTesta!=0)) && (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(34))==false)))
                                {
                                beldenoISOClass.ReportCmd("** Modifico lastAcc > G1Limit****", true);
                                fAccXY = beldenoISOClass.XYacc;
                                if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                }
                            }
                            }
                        }
                        else
                        if (ListCmd[0].Contains("G00"))
                        {
                        if (ListCmd[0].Contains("A"))
                                {
                                double tmpAccXY = 1;
                                int indAccXY;
                                indAccXY = ListCmd[0].IndexOf("A");
                                tmpAccXY = Double.Parse(ListCmd[0].Substring(indAccXY + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                                ListCmd[0] = ListCmd[0].Substring(0, indAccXY - 1) + Environment.NewLine;
                                if (tmpAccXY < beldenoISOClass.m_G0Limit)
                                    {
                                    if (lastAcc[ASSEX] > 0)
                                        {
                                        if (beldenoISOClass.canSpeedMode()) //SPEED MODE canSpeedMode
                                            {
                                            fAccXY = 1000 * beldenoISOClass.CoeffAccM56 / (60 * lastAcc[ASSEX]);
                                            if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                            }
                                        else
                                            {
                                            //profili normali
                                            fAccXY = 1000 * (float)beldenoISOClass.m_dRapp / (60 * lastAcc[ASSEX]);
                                            if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                            }
                                        }
                                    }
                                else
                                    {
                                    beldenoISOClass.ReportCmd("** Modifico lastAcc 2****", true);
                                    fAccXY = beldenoISOClass.XYacc;
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                }
                                else
                                {
                                    // Without an A value, any acceleration left above XYacc by an
                                    // earlier reduced move is brought back to XYacc. No equality
                                    // check is needed here because lastAccSet is strictly greater.
                                    // If it is not greater, XYacc is still restored when the G00
                                    // has no F word.
                                    if (beldenoISOClass.lastAccSet > beldenoISOClass.XYacc)
                                        {
                                        fAccXY = beldenoISOClass.XYacc;
                                        }
                                    else 
                                    if (!ListCmd[0].Contains("F"))
                                    {
                                    beldenoISOClass.ReportCmd("** Modifico lastAcc 3****", true);
                                        fAccXY = beldenoISOClass.XYacc;
                                        if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                    }
                                }
                        }
                        else
                        {
                        i = 0;
                        msgLen = 0;
                        }

            // Feed adjustments only apply to lines carrying an F word. A line without one takes
            // the else branch further down, which sets actualFeed to 0.
            if (ListCmd[0].Contains("F"))
                {
                if (ListCmd[0].Contains("G02") || ListCmd[0].Contains("G03"))
                    {
                    // isArco is cleared as soon as it is consumed. The small-arc feed reduction,
                    // acceleration reduction and dwell all run only for arcs flagged above, with
                    // tangential mode on and speed mode off.
                    if (isArco && beldenoISOClass.fTangenzialitaOn&&(!beldenoISOClass.SpeedMode()))
                        {
                        isArco = false;
                        if (beldenoISOClass.m_FeedRed > 1)
                            {
                            int indexVel;
                            double tmpIsFeed;
                            indexVel = ListCmd[0].IndexOf("F");
                            // The divisor falls linearly from m_FeedRed at radius m_RaggioMin to 1
                            // at radius m_RaggioMaxCorre. For example, m_RaggioMin = 1,
                            // m_RaggioMaxCorre = 11, m_FeedRed = 3 and radius 6 give 5 * (-2) / 10
                            // + 3 = 2, so F1000 becomes F500.
                            double umrUnitVelVis = (isRaggio - beldenoISOClass.m_RaggioMin) * (1 - beldenoISOClass.m_FeedRed) / (beldenoISOClass.m_RaggioMaxCorre - beldenoISOClass.m_RaggioMin) + beldenoISOClass.m_FeedRed; 
                            // Below m_RaggioMin the straight-line formula would exceed m_FeedRed.
                            // The divisor is therefore capped there, so the smallest arcs get the
                            // same reduction as radius m_RaggioMin.
                            if (umrUnitVelVis > beldenoISOClass.m_FeedRed) umrUnitVelVis = beldenoISOClass.m_FeedRed;
                            // The feed is parsed from after F to the end of the line, so F must be
                            // the last word. That holds once any A value has been stripped above.
                            tmpIsFeed = Double.Parse(ListCmd[0].Substring(indexVel + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut)) / umrUnitVelVis;

                            // The reduced feed is never allowed below a tenth of m_FeedMin. For
                            // example, m_FeedMin = 200 keeps it at 20 or more.
                            if (tmpIsFeed < (beldenoISOClass.m_FeedMin/10)) tmpIsFeed = (beldenoISOClass.m_FeedMin/10);
                            // Substring(0, indexVel - 1) removes the character before F together
                            // with the old value. The new F word is then appended with a leading
                            // space.
                            ListCmd[0] = ListCmd[0].Substring(0, indexVel - 1) + " F" + tmpIsFeed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        // The arc acceleration is reduced the same way. The base acceleration from
                        // the speed-mode or normal formula is divided by a divisor that falls from
                        // m_AccRed at m_RaggioMin to 1 at m_RaggioMaxCorre. With m_AccRed = 2, an
                        // arc at or below m_RaggioMin gets half the base acceleration.
                        if (beldenoISOClass.m_AccRed > 1)
                            {
                            if (lastAcc[ASSEX] > 0)
                                {
                                float urmtmpAccXY=0;//forzatura accelerazione di ritardo
                                double umrUnittmpAccXY;
                                if (beldenoISOClass.canSpeedMode()) //SPEED MODE canSpeedMode
                                    urmtmpAccXY = 1000 * beldenoISOClass.CoeffAccM56 / (60 * lastAcc[ASSEX]);
                                else
                                    //profili normali
                                    urmtmpAccXY = 1000 * (float)beldenoISOClass.m_dRapp / (60 * lastAcc[ASSEX]);
                                umrUnittmpAccXY = (isRaggio - beldenoISOClass.m_RaggioMin) * (1 - beldenoISOClass.m_AccRed) / (beldenoISOClass.m_RaggioMaxCorre - beldenoISOClass.m_RaggioMin) + beldenoISOClass.m_AccRed;
                                if (umrUnittmpAccXY > beldenoISOClass.m_AccRed) umrUnittmpAccXY = beldenoISOClass.m_AccRed;
                                
                                fAccXY = urmtmpAccXY / (float) umrUnittmpAccXY;
                                    if (fAccXY == beldenoISOClass.lastAccSet) fAccXY = 0;
                                }
                            // The G600 is built here and fAccXY is reset to 0, so the generic G600
                            // step after this section does not build a second one. lastAccSet
                            // records what the controller will now have.
                            if (fAccXY>0)
                            {
                            msg = "G600 X" + fAccXY.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " Y" + fAccXY.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            beldenoISOClass.lastAccSet = fAccXY;
                            fAccXY = 0;
                            }
                            }
                        // Arcs below m_RaggioMin get a G04 dwell sent before them. msg3 and the
                        // two G615 lines are placed around the arc by the send step at the end.
                        if (isRaggio<beldenoISOClass.m_RaggioMin)
                            {
                            msg3 = "G04 F5" + Environment.NewLine;
                            
                            // Above Livello 1, a G615 F1000 is sent before the arc (msg4) and a
                            // G615 with ZeroVelNorm * 1000 after it (msg5). The value in effect
                            // after the arc is therefore ZeroVelNorm * 1000. ZeroVelNorm = 0.5,
                            // for example, gives G615 F500.
                            if (beldenoISOClass.Livello > 1)
                                {
                                msg4 = "G615 F"+(1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                msg5 = "G615 F"+(beldenoISOClass.ZeroVelNorm*1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                }
                            }
                        }
                    }
                else
                        {
                        // Only G01 lines get a feed rule in this branch, and this includes arcs
                        // just rewritten as G01.
                        if (ListCmd[0].Contains("G01"))
                            {
                            int indexVel;
                            double ind;
                            indexVel = ListCmd[0].IndexOf("F");
                            // With tangential mode on and speed mode off, the feed is raised to at
                            // least m_FeedMin. Otherwise the line's feed is replaced by lastVel
                            // whatever value it carried.
                            if(beldenoISOClass.fTangenzialitaOn && (!beldenoISOClass.SpeedMode()))
                                {
                                ind=double.Parse(ListCmd[0].Substring(indexVel + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                                if (ind < beldenoISOClass.m_FeedMin) ind = beldenoISOClass.m_FeedMin;
                                ListCmd[0] = ListCmd[0].Substring(0, indexVel - 1) + " F" + ind.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                }
                            else
                            ListCmd[0] = ListCmd[0].Substring(0, indexVel - 1) + " F" + lastVel.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        }

                // On a Hiwin system, a G00 whose F exceeds 40 has its F word cut off along with
                // the character before it. The rapid is then sent with no feed.
                if (ListCmd[0].Contains("G00"))
                    {
                        if (beldenoISOClass.fSistemaHiwin)
                        {
                            int indexVel;
                            double ind;
                            indexVel = ListCmd[0].IndexOf("F");
                            ind = double.Parse(ListCmd[0].Substring(indexVel + 1).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut));
                            if (ind > 40)
                                ListCmd[0] = ListCmd[0].Substring(0, indexVel - 1) + Environment.NewLine;
                        }
                    }
                    }
                else
                    {
                    // A line with no F records a current feed of 0.
                    beldenoISOClass.actualFeed = 0;
                    }

                    // A positive fAccXY left by the motion-type branches becomes a G600 that sets
                    // the same value on X and Y. lastAccSet remembers it so an identical later
                    // request is suppressed, and fAccXY is reset because it is a field that would
                    // otherwise carry into the next call.
                    if (fAccXY > 0)
                                    {
                        beldenoISOClass.ReportCmd("** Modifico acc ****"+fAccXY.ToString(),true);
                                    msg = "G600 X" + fAccXY.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " Y" + fAccXY.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                    beldenoISOClass.lastAccSet = fAccXY;
                                    fAccXY = 0;
                                    }

            // The condition reduces to fUte45 == 1 or OffsetL != 0 or OffsetT != 0; with all three
            // off, the line goes out with uncompensated coordinates.
            if (!(beldenoISOClass.fUte45 != 1 && beldenoISOClass.OffsetL == 0) ||
                    (beldenoISOClass.OffsetT != 0))
                {
                    // Inside compensation the pending G600 is appended to fileisodst in file
                    // mode, or sent to the controller otherwise, and msg is cleared. The final
                    // send below then carries no G600.
                    if (msg != string.Empty)
                        {
                        if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                            fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg);
                        else
                            Ok = beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg, msg.Length);
                        beldenoISOClass.ReportCmd("**tmp** " + msg + " * ****", true);
                        msg=string.Empty;
                        }

                    // The compensated rapid is written without spaces, in the form G00X..Y..Z.. or
                    // G00X..Y..W... The angle word stays as it was, with only X and Y shifted.
                    if (ListCmd[0].Contains("G00"))
                        {
                        // With Livello above 17 and |OffsetL| under the dynamic limit, only the
                        // side offset OffsetT is applied. The other branch also applies OffsetL
                        // along the direction of travel.
                        if ((beldenoISOClass.Livello > 17) && (Math.Abs(beldenoISOClass.OffsetL) < Math.Abs(beldenoISOClass.fLimiteOffsetLdinamico)))
                            {
                            // A Z or W word on a rapid is read as the tool angle in degrees. Z is
                            // tried first. The inner tests repeat the read because a line may
                            // carry W without Z.
                            if (ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z") == 1 || ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W") == 1)
                                {
                                if (ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y") == 1 && ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z") == 1)
                                    {
                                    // The side offset is (OffsetT, 0) rotated by the angle. For
                                    // example, OffsetT = 2 and Z = 90 give X - 2 and Y + 0, and Z
                                    // = 0 gives X + 0 and Y + 2.
                                    XCorreFine = (float)(Xfine - beldenoISOClass.OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + beldenoISOClass.OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Z" + Zfine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                    // Zfine is kept in radians from here on, because the G01 and
                                    // arc code and the next call feed Zini and Zfine straight into
                                    // Math.Sin and Math.Cos.
                                    Zfine = (float)(Zfine * Math.PI / 180);
                                    }
                                else
                                    if (ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y") == 1 && ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W") == 1)
                                        {
                                        XCorreFine = (float)(Xfine - beldenoISOClass.OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                        YCorreFine = (float)(Yfine + beldenoISOClass.OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                        ListCmd[0] = "G00X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "W" + Zfine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                        Zfine = (float)(Zfine * Math.PI / 180);
                                        }
                                }
                            else
                                {
                                // A rapid with X and Y but no angle word is not sent at all. It
                                // only moves the uncompensated position to X, Y. The next G01 or
                                // arc then sends its own G00 to the compensated start if that
                                // start differs from the last compensated end.
                                float Xread, Yread;
                                if (ip_ConvRigaASCII_NUM(out Xread, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yread, ListCmd[0], "Y") == 1)
                                    {
                                    Xfine = Xread;
                                    Yfine = Yread;
                                    Xini = Xfine;
                                    Yini = Yfine;
                                    Zini = Zfine;
                                    XCorreIni = XCorreFine;
                                    YCorreIni = YCorreFine;
                                    // Any pending G600 was already sent or filed above. The early
                                    // return skips the final send step, so the rapid itself leaves
                                    // no line.
                                    ListCmd.RemoveAt(0);
                                    return true;
                                    }
                                }
                            }
                        else
                            {
                            // This branch applies both offsets: OffsetL along the angle and
                            // OffsetT across it. It covers the dynamic-limit case failing as well
                            // as Livello 17 or below.
                            if (ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z") == 1 || ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W") == 1)
                                {
                                if (ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y") == 1 && ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z") == 1)
                                    {
                                    // The offset vector (OffsetL, OffsetT) is rotated by the
                                    // angle. For example, OffsetL = 3, OffsetT = 1 and Z = 0 move
                                    // the point by +3 in X and +1 in Y.
                                    XCorreFine = (float)(Xfine + beldenoISOClass.OffsetL * Math.Cos(Zfine * Math.PI / 180) - beldenoISOClass.OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + beldenoISOClass.OffsetL * Math.Sin(Zfine * Math.PI / 180) + beldenoISOClass.OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Z" + Zfine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                    Zfine = (float)(Zfine * Math.PI / 180);
                                    }
                                else
                                if (ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y") == 1 && ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W") == 1)
                                    {
                                    XCorreFine = (float)(Xfine + beldenoISOClass.OffsetL * Math.Cos(Zfine * Math.PI / 180) - beldenoISOClass.OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + beldenoISOClass.OffsetL * Math.Sin(Zfine * Math.PI / 180) + beldenoISOClass.OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "W" + Zfine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                    Zfine = (float)(Zfine * Math.PI / 180);
                                    }
                                }
                            else
                                {
                                float Xread, Yread;
                                if (ip_ConvRigaASCII_NUM(out Xread, ListCmd[0], "X") == 1 && ip_ConvRigaASCII_NUM(out Yread, ListCmd[0], "Y") == 1)
                                    {
                                    Xfine = Xread;
                                    Yfine = Yread;
                                    Xini = Xfine;
                                    Yini = Yfine;
                                    Zini = Zfine;
                                    XCorreIni = XCorreFine;
                                    YCorreIni = YCorreFine;
                                    ListCmd.RemoveAt(0);
                                    return true;
                                    }
                                }
                            }
                        }

                    // A G01 takes its angle from its own direction. The compensated start and end
                    // both use that single angle.
                    if (ListCmd[0].Contains("G01"))
                        {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        if ((beldenoISOClass.Livello > 17) && (Math.Abs(beldenoISOClass.OffsetL) < Math.Abs(beldenoISOClass.fLimiteOffsetLdinamico)))
                            {
                            // The angle in radians is the direction from the previous
                            // uncompensated end (Xini, Yini) to this line's end. A zero-length
                            // move gives Math.Atan2(0, 0), which is 0.
                            Zfine = (float)(Math.Atan2(Yfine - Yini, Xfine - Xini));
                            //solo definisco la nuova posizione dell'utensile, non il prox
                            XCorreIni = (float)(Xini - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            // msg2 is a positioning rapid to the compensated start of this
                            // segment, needed because the side offset moves with the direction.
                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            // The rapid is sent only when InToll does not accept both axes against
                            // the previous compensated end at 0.1. For example, with OffsetT = 1,
                            // a move along +X ending at (10, 0) leaves a compensated end of (10,
                            // 1). A following move along +Y starts at (9, 0), so G00X9.000Y0.000
                            // is inserted.
                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2,true);
                                }
                            // After the positioning rapid, the compensated end is computed with
                            // the same angle. It replaces the line, keeping F only when
                            // ip_ConvRigaASCII_NUM finds one, and becomes the reference for the
                            // next segment's start check.
                            msg2 = string.Empty;
                            //ri-definisco la nuova posizione dell'utensile, del prox
                            XCorreFine = (float)(Xfine - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G01X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G01X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        else
                            {
                            // Same steps as the dynamic case, but the start and end are also
                            // shifted by OffsetL along the direction of travel.
                            Zfine = (float)(Math.Atan2(Yfine - Yini, Xfine - Xini));
                            XCorreIni = (float)(Xini + beldenoISOClass.OffsetL * Math.Cos(Zfine) - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetL * Math.Sin(Zfine) + beldenoISOClass.OffsetT * Math.Cos(Zfine));
                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2, true);
                                }
                            msg2 = string.Empty;
                            XCorreFine = (float)(Xfine + beldenoISOClass.OffsetL * Math.Cos(Zfine) - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetL * Math.Sin(Zfine) + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G01X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G01X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        }


                    // For arcs the tool angle differs at the two ends, so InfoArco supplies a
                    // start angle and an end angle. The start point uses the start angle and the
                    // end point uses the end angle.
                    if (ListCmd[0].Contains("G02"))
                        {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float raggioini;
                        ip_ConvRigaASCII_NUM(out raggioini, ListCmd[0], "R");
                        if ((beldenoISOClass.Livello > 17) && (Math.Abs(beldenoISOClass.OffsetL) < Math.Abs(beldenoISOClass.fLimiteOffsetLdinamico)))
                            {
                            // InfoArco returns both angles packed in an integer Point, scaled by
                            // 10000. Dividing by 10000f gives radians with a resolution of 0.0001.
                            // The last argument is 1 here for G02 and 0 in the G03 branch.
                            Point currentPoint = InfoArco(raggioini, Xini, Xfine, Yini, Yfine, 1);
                            Zini = currentPoint.X / 10000f;
                            Zfine = currentPoint.Y / 10000f;
                            //solo definisco la nuova posizione dell'utensile, non il prox
                            XCorreIni = (float)(Xini - beldenoISOClass.OffsetT * Math.Sin(Zini));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetT * Math.Cos(Zini));

                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2, true);
                                }
                            msg2 = string.Empty;
                            //ri-definisco la nuova posizione dell'utensile, del prox
                            XCorreFine = (float)(Xfine - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            // raggioDeterm is the sign of the programmed radius, +1 or -1. The
                            // signed R value that selects the arc form is therefore kept after the
                            // magnitude changes.
                            float raggioDeterm = Math.Abs(raggioini) / (raggioini);
                            // For G02 the side offset is added to the radius magnitude. For
                            // example, R-5 with OffsetT = 1 becomes R-6.000. OffsetL never changes
                            // the radius.
                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G02X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) + beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G02X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) + beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        else
                            {
                            Point currentPoint = InfoArco(raggioini, Xini, Xfine, Yini, Yfine, 1);
                            Zini = currentPoint.X / 10000f;
                            Zfine = currentPoint.Y / 10000f;
                            XCorreIni = (float)(Xini + beldenoISOClass.OffsetL * Math.Cos(Zini) - beldenoISOClass.OffsetT * Math.Sin(Zini));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetL * Math.Sin(Zini) + beldenoISOClass.OffsetT * Math.Cos(Zini));
                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2, true);
                                }
                            msg2 = string.Empty;
                            XCorreFine = (float)(Xfine + beldenoISOClass.OffsetL * Math.Cos(Zfine) - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetL * Math.Sin(Zfine) + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            float raggioDeterm = Math.Abs(raggioini) / (raggioini);
                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G02X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) + beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G02X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) + beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        }

                    // G03 mirrors G02 except for the InfoArco direction argument and the sign of
                    // the radius change.
                    if (ListCmd[0].Contains("G03"))
                        {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float raggioini;
                        ip_ConvRigaASCII_NUM(out raggioini, ListCmd[0], "R");
                        if ((beldenoISOClass.Livello > 17) && (Math.Abs(beldenoISOClass.OffsetL) < Math.Abs(beldenoISOClass.fLimiteOffsetLdinamico)))
                            {
                            Point currentPoint = InfoArco(raggioini, Xini, Xfine, Yini, Yfine, 0);
                            Zini = currentPoint.X / 10000f;
                            Zfine = currentPoint.Y / 10000f;
                            //solo definisco la nuova posizione dell'utensile, non il prox
                            XCorreIni = (float)(Xini - beldenoISOClass.OffsetT * Math.Sin(Zini));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetT * Math.Cos(Zini));

                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2, true);
                                }
                            msg2 = string.Empty;

                            //ri-definisco la nuova posizione dell'utensile, del prox
                            XCorreFine = (float)(Xfine - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            // For G03 the side offset is subtracted from the radius magnitude. For
                            // example, R5 with OffsetT = 1 becomes R4.000.
                            float raggioDeterm = Math.Abs(raggioini) / (raggioini);
                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G03X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) - beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G03X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) - beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        else
                            {
                            Point currentPoint = InfoArco(raggioini, Xini, Xfine, Yini, Yfine, 0);
                            Zini = currentPoint.X / 10000f;
                            Zfine = currentPoint.Y / 10000f;
                            XCorreIni = (float)(Xini + beldenoISOClass.OffsetL * Math.Cos(Zini) - beldenoISOClass.OffsetT * Math.Sin(Zini));
                            YCorreIni = (float)(Yini + beldenoISOClass.OffsetL * Math.Sin(Zini) + beldenoISOClass.OffsetT * Math.Cos(Zini));
                            msg2 = "G00X" + XCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreIni.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;

                            if (!InToll(XCorreIni, XCorreFine, 0.1f) || !InToll(YCorreIni, YCorreFine, 0.1f))
                                {
                                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                                    {
                                    fileisodst.Add("N" + beldenoISOClass.lineNum++ + msg2);
                                    }
                                else
                                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg2, msg2.Length);
                                beldenoISOClass.ReportCmd("**tmp corre** " + msg2 + " * ****", true);
                                beldenoISOClass.ReportOut(msg2, true);
                                }
                            msg2 = string.Empty;

                            XCorreFine = (float)(Xfine + beldenoISOClass.OffsetL * Math.Cos(Zfine) - beldenoISOClass.OffsetT * Math.Sin(Zfine));
                            YCorreFine = (float)(Yfine + beldenoISOClass.OffsetL * Math.Sin(Zfine) + beldenoISOClass.OffsetT * Math.Cos(Zfine));

                            float raggioDeterm = Math.Abs(raggioini) / (raggioini);
                            if (ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F") == 1)
                                ListCmd[0] = "G03X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) - beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            else
                                ListCmd[0] = "G03X" + XCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "Y" + YCorreFine.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "R" + (raggioDeterm * (Math.Abs(raggioini) - beldenoISOClass.OffsetT)).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            }
                        }
                    // The uncompensated end, the angle in radians and the compensated end become
                    // the start values for the next call. Lines of any other type leave these
                    // fields untouched.
                    Xini =Xfine;
                    Yini = Yfine;
                    Zini = Zfine;
                    XCorreIni = XCorreFine;
                    YCorreIni = YCorreFine;
                    }



                // outDataRep stays empty unless file mode fills it below.
                string outDataRep = "";
                // In file mode, each non-empty piece gets its own N number in send order: G600,
                // dwell, first G615, the command, then the restoring G615. The lineNum++ after
                // each keeps the numbering consecutive.
                if (beldenoISOClass.inISO && beldenoISOClass.isoFile)
                    {
                    if (msg != string.Empty)
                        {
                        msg = "N" + beldenoISOClass.lineNum++ + msg;
                        fileisodst.Add(msg);
                        beldenoISOClass.ReportCmd("**tmp** " + msg + " * ****",true);
                        }
                    if (msg3 != string.Empty)
                        {
                        msg3 = "N" + beldenoISOClass.lineNum++ + msg3;
                        fileisodst.Add(msg3);
                        beldenoISOClass.ReportCmd("**tmp1** " + msg3 + " * ****",true);
                        }
                    if(msg4!=string.Empty)
                        {
                        // lineNum+++msg4 is read as lineNum++ + msg4: the current number is used
                        // and then incremented.
                        msg4="N"+ beldenoISOClass.lineNum+++msg4;
                        fileisodst.Add(msg4);
                        beldenoISOClass.ReportCmd("**tmpZeroVel1** " + msg4 + " * ****",true);
                        }

                    // The command line itself is always written and numbered, even when no extra
                    // lines were produced.
                    outDataRep = "N" + beldenoISOClass.lineNum++ + ListCmd[0];
                    fileisodst.Add(outDataRep);
                    beldenoISOClass.ReportCmd("***** " + fileisodst[fileisodst.Count - 1] + " * ****",true);

                    if(msg5!=string.Empty)
                        {
                        msg5="N"+ beldenoISOClass.lineNum+++msg5;
                        fileisodst.Add(msg5);
                        beldenoISOClass.ReportCmd("**tmpZeroVelNorm** " + msg5 + " * ****",true);
                        }

                    // Appending to the list cannot fail, so file mode always counts as a success.
                    // This replaces any failure recorded by an earlier SetIso call during offset
                    // compensation.
                    Ok = true;
                    }
                else
                    Ok = Ok && beldenoISOClass.SetIso.Invoke(beldenoISOClass.h1, msg + msg3 + msg4 + ListCmd[0] + msg5, msg.Length + msg3.Length + msg4.Length + ListCmd[0].Length + msg5.Length);
                    // Without file mode, all pieces go to the controller in one SetIso call, in
                    // the same order as the file, with the summed length. Any exception from
                    // ReportOut is swallowed, so reporting never affects the result.
                    try
                    {
                        beldenoISOClass.ReportOut(msg+msg3+msg4+outDataRep+msg5,true);
                    }
                    catch { }
                // On a failed send, the controller's error code is stored (truncated to short) in
                // fErrorVal1. The whole queue is then dropped, so later lines are not sent after a
                // missing one.
                if (Ok == false)
                    {
                    int tmp;
                    tmp = beldenoISOClass.GetLastErrorCode.Invoke(beldenoISOClass.h1);
                    ListCmd.Clear();
                    beldenoISOClass.ReportCmd("***** ERROR SENDING COMMAND 2***** " + tmp.ToString(),true);
                    beldenoISOClass.fErrorVal1 = (short)tmp;
                    return false;
                    }
                }
                // Reached both after a successful send and when a repeated G01 is skipped. Either
                // way, exactly one line leaves the queue.
                ListCmd.RemoveAt(0);
                msg3 = string.Empty;
                msg = string.Empty;
                msg4 = string.Empty;
                msg5 = string.Empty;
                return true;
            }
        }
}
