/*
 * Reads the words of one motion line and feeds a biarc interpolator with the results. G0G1 parses
 * F, X, Y, Z, W, C, U and V with ip_ConvRigaASCII_NUM and rebuilds the line from the axes that
 * GetWork(h1) allows. It keeps the last positions, the feed and the G0 start point in static state
 * shared with the rest of the class. A feed change drains the interpolator through
 * InterIso_gestioneSvuotamentoBuffer, and InterIso_gestioneAggiuntaPunto pushes points into it.
 * Each finished biarc is read by InterIso_scaricaBiarco and queued into ListCmd through
 * InterIso_spedisciComando. Centro_Raggio and InfoArco turn a radius-defined arc into a centre and
 * a pair of angles, both scaled by 10000 into integer Points.
 */
namespace dorvoNix
{
    using System;
    using System.Drawing;
    using System.Text;
    using System.Windows.Forms;

    public partial class ISOtraslate
    {
        /// <summary>
        /// Rewrites Comando in place as a new G00 or G01 line built from the axis words that
        /// GetWork(h1) enables, and returns true exactly when Comando was replaced. Positions are
        /// stored even when their word is not written, so later lines and the distance check see
        /// the latest values.
        /// </summary>
        public static bool G0G1(ref string Comando, long g)
        {
            bool rewritten = false;
            bool g0FeedChange = false;
            // g is formatted with two digits, so 0 gives G00 and 1 gives G01.
            string output = "G" + g.ToString("00");
            float value = 0f;
            string pointText = "";
            if (ip_ConvRigaASCII_NUM(out value, Comando, "F") == 1)
            {
                // Feed scaling: F6000 gives lastVel 6, which is doubled to 12, capped by the
                // smaller of Vmax[0] and Vmax[1] in the loop, then raised to at least 0.1.
                // lastVelRot is value times 2000, with a floor of 1000000.
                lastVel = value / 1000f;
                lastVelRot = value * 1000f * 2f;
                double cappedVel = lastVel * 2.0;
                for (short i = 0; i < 2; i = (short) (i + 1))
                {
                    double vmax = beldenoISOClass.Vmax[i];
                    if (cappedVel > vmax)
                    {
                        cappedVel = vmax;
                    }
                }
                lastVel = cappedVel;
                if (lastVel < 0.1)
                {
                    lastVel = 0.1;
                }
                if (lastVelRot < 1000000.0)
                {
                    lastVelRot = 1000000.0;
                }
                uint result = 0;
                // The queue is drained before the new speed is set, so segments already queued go
                // out first. fAddPoint then makes the next pushed point start from the last G0 end
                // point. The drain result is not checked here.
                InterIso_gestioneSvuotamentoBuffer(ref result);
                fAddPoint = true;
                InterIso.BIARC_SetVeloc(lastVel);
                // Only a G0 line marks a pending feed change. It forces an F word even on a long
                // move, or turns the line into a bare F word if no axis is written.
                g0FeedChange = g == 0L;
            }
            if (ip_ConvRigaASCII_NUM(out value, Comando, "X") == 1)
            {
                // The value goes through TOPRECISION before it is stored. Output numbers use fDEC
                // with nDecOut swapped back to nDecIn, which reverses the swap made when parsing.
                posX = beldenoISOClass.TOPRECISION(value);
                fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                if (fG01)
                {
                    output = output + " X" + posX.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    // pointText collects "X;Y" plus a newline for ReportPoint. Lines with only one of X
                    // or Y give a partial record.
                    pointText = pointText + posX.ToString(beldenoISOClass.fDEC) + ";";
                    rewritten = true;
                }
            }
            if (ip_ConvRigaASCII_NUM(out value, Comando, "Y") == 1)
            {
                posY = beldenoISOClass.TOPRECISION(value);
                fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                if (fG01)
                {
                    output = output + " Y" + posY.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    pointText = pointText + posY.ToString(beldenoISOClass.fDEC);
                    pointText = pointText + Environment.NewLine;
                    rewritten = true;
                }
            }
            if (ip_ConvRigaASCII_NUM(out value, Comando, "Z") == 1)
            {
                posZ = beldenoISOClass.TOPRECISION(value);
                fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                if (fG01)
                {
                    // With fTesta 1, Z is written as W, and only when checkFresaPark() agrees.
                    // With any other fTesta value, no Z word is written but rewritten is still set.
                    if (beldenoISOClass.fTesta == 0)
                    {
                        output = output + " Z" + posZ.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    }
                    else if ((beldenoISOClass.fTesta == 1) && beldenoISOClass.checkFresaPark())
                    {
                        output = output + " W" + posZ.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    }
                    rewritten = true;
                }
                // Any Z word clears fG01. On a G0 line it also sets lastVel to 0, which stays 0
                // until the next F word and so suppresses the F and A words below.
                fG01 = false;
                if (g == 0L)
                {
                    lastVel = 0.0;
                }
            }
            if (ip_ConvRigaASCII_NUM(out value, Comando, "W") == 1)
            {
                posW = beldenoISOClass.TOPRECISION(value);
                fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                if (fG01)
                {
                    output = output + " W" + posW.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    rewritten = true;
                }
                // W clears fG01 like Z but leaves lastVel unchanged.
                fG01 = false;
            }
            // C is parsed into posC only when fSistema is set, and it is never written to the
            // output.
            if (beldenoISOClass.fSistema && (ip_ConvRigaASCII_NUM(out value, Comando, "C") == 1))
            {
                posC = beldenoISOClass.TOPRECISION(value);
            }
            // U and V are handled only when fFresa is set. With fTesta 1, the V value is written
            // as a U word.
            if (beldenoISOClass.fFresa)
            {
                if (ip_ConvRigaASCII_NUM(out value, Comando, "U") == 1)
                {
                    posU = beldenoISOClass.TOPRECISION(value);
                    fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                    if (fG01)
                    {
                        output = output + " U" + posU.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        rewritten = true;
                    }
                }
                if (ip_ConvRigaASCII_NUM(out value, Comando, "V") == 1)
                {
                    posV = beldenoISOClass.TOPRECISION(value);
                    fG01 = beldenoISOClass.GetWork(beldenoISOClass.h1);
                    if (fG01)
                    {
                        if (beldenoISOClass.fTesta == 0)
                        {
                            output = output + " V" + posV.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        }
                        else if (beldenoISOClass.fTesta == 1)
                        {
                            output = output + " U" + posV.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        }
                        rewritten = true;
                    }
                }
            }
            if (rewritten)
            {
                // F and A are added only when a positive feed is known and the line carries X or
                // Y. dist is measured from the last G0 end point: with that at (0,0) and a G0 to
                // (3,4), dist is 5, which is below 10, so the line gets both an F word and A5.
                if ((lastVel > 0.0) && ((ip_ConvRigaASCII_NUM(out value, Comando, "X") == 1) || (ip_ConvRigaASCII_NUM(out value, Comando, "Y") == 1)))
                {
                    double dist = Math.Sqrt(((posX - beldenoISOClass.last_g0_posX) * (posX - beldenoISOClass.last_g0_posX)) + ((posY - beldenoISOClass.last_g0_posY) * (posY - beldenoISOClass.last_g0_posY)));
                    // F is written on every G1, on a G0 shorter than 10 units, and on a G0 whose
                    // own line changed the feed.
                    if (((g != 0L) || (dist < 10.0)) | g0FeedChange)
                    {
                        g0FeedChange = false;
                        output = output + " F" + lastVel.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    }
                    // Each G0 that reaches here carries its distance as an A word.
                    if (g == 0L)
                    {
                        g0FeedChange = false;
                        output = output + " A" + dist.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    }
                }
                Comando = output;
                // A written G0 becomes the new interpolator start point and sets fAddPoint. Each
                // written G1 adds one to fCountPoint.
                if (g == 0L)
                {
                    fAddPoint = true;
                    beldenoISOClass.last_g0_posX = posX;
                    beldenoISOClass.last_g0_posY = posY;
                    fG01 = false;
                }
                if (g == 1L)
                {
                    beldenoISOClass.fCountPoint = beldenoISOClass.fCountPoint + 1;
                }
            }
            else if (g0FeedChange)
            {
                // A G0 line with an F word but no written axis becomes a bare F word, so the feed
                // still reaches the output.
                rewritten = true;
                Comando = "F" + lastVel.ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
            }
            // ReportPoint is called on every call, with an empty string when no X or Y was
            // written.
            beldenoISOClass.ReportPoint(pointText);
            return rewritten;
        }

        /// <summary>
        /// Uses the same scan as ip_ConvRigaASCII_NUM but also accepts commas and splits the text
        /// at them. "X1.5,2" gives var1 1.5 and var2 2, and "1,2,3" also gives 1 and 2. Text with
        /// no comma leaves var2 at 0. Returns -1 when key is absent, 0 when no number follows or
        /// the number is too long, and 1 otherwise.
        /// </summary>
        public static short ip_ConvRigaASCII_NUM2(out float var1, out float var2, string str, string key)
        {
            var1 = 0f;
            var2 = 0f;
            short retVal = -1;
            int index = str.IndexOf(key);
            if (index >= 0)
            {
                StringBuilder builder = new StringBuilder();
                short digits = 0;
                // Spaces after the key are skipped, but this skip stops one character before the
                // end of str.
                for (index += key.Length; (index < (str.Length - 1)) && (' ' == str[index]); index++)
                {
                }
                while ((str.Length > index) && (str.Substring(index, 1).IndexOfAny(",.+-1234567890".ToCharArray()) >= 0))
                {
                    builder.Append(str[index++]);
                    if ((digits = (short) (digits + 1)) > beldenoISOClass.IP_MAX_STR_ISO)
                    {
                        return 0;
                    }
                }
                if (digits > 0)
                {
                    float.TryParse(Convert.ToString(builder).Split(new char[] { ',' })[0].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out var1);
                    if (Convert.ToString(builder).IndexOf(',') >= 0)
                    {
                        float.TryParse(Convert.ToString(builder).Split(new char[] { ',' })[1].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out var2);
                    }
                    retVal = 1;
                }
                else
                {
                    retVal = 0;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Reads the number after the first occurrence of key anywhere in str, so the key is
        /// matched as a plain substring. For "G01 X12.5 Y3" and key "X" it collects "12.5" and
        /// returns 1. Returns -1 if key is absent. Returns 0 if no digit, sign or point follows, or
        /// if the run exceeds IP_MAX_STR_ISO characters, and var then stays 0.
        /// </summary>
        public static short ip_ConvRigaASCII_NUM(out float var, string str, string key)
        {
            var = 0f;
            short retVal = -1;
            int index = str.IndexOf(key);
            if (index >= 0)
            {
                StringBuilder builder = new StringBuilder();
                short digits = 0;
                for (index += key.Length; (index < (str.Length - 1)) && (' ' == str[index]); index++)
                {
                }
                while ((str.Length > index) && (str.Substring(index, 1).IndexOfAny(".+-1234567890".ToCharArray()) >= 0))
                {
                    builder.Append(str[index++]);
                    if ((digits = (short) (digits + 1)) > beldenoISOClass.IP_MAX_STR_ISO)
                    {
                        return 0;
                    }
                }
                if (digits > 0)
                {
                    // nDecIn is replaced by nDecOut before float.TryParse, which uses the current
                    // culture. A run that does not parse, such as "+-", leaves var at 0 but still
                    // returns 1.
                    builder.Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut);
                    float.TryParse(Convert.ToString(builder), out var);
                    retVal = 1;
                }
                else
                {
                    retVal = 0;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Reads key followed by two bracketed numbers, as in key[995][2]. The second must equal 2,
        /// otherwise -1 is returned with var holding the first value. The first value is mapped: 0
        /// to 590 stays unchanged, 991 to 999 loses 390 (995 gives 605), and 600 to 990 gains 100
        /// (700 gives 800). Any other value returns -1.
        /// </summary>
        public static short ip_ConvRigaASCII_MAT(out float var, string str, string key)
        {
            int firstClose;
            int secondClose;
            short retVal = -1;
            var = 0f;
            int startIndex = str.IndexOf(key);
            if (startIndex < 0)
            {
                return retVal;
            }
            startIndex += key.Length;
            startIndex = str.IndexOf("[", startIndex);
            if (startIndex < 0)
            {
                return retVal;
            }
            startIndex++;
            if ((firstClose = str.IndexOf("]", startIndex)) < 0)
            {
                return retVal;
            }
            // An unparsable first value leaves var at 0, which falls in the 0 to 590 range, so 1
            // is still returned if the second value is 2.
            float.TryParse(str.Substring(startIndex, firstClose - startIndex), out var);
            startIndex = firstClose + 1;
            startIndex = str.IndexOf("[", startIndex);
            if (startIndex < 0)
            {
                return retVal;
            }
            startIndex++;
            if ((secondClose = str.IndexOf("]", startIndex)) < 0)
            {
                return retVal;
            }
            float.TryParse(str.Substring(startIndex, secondClose - startIndex), out float secondValue);
            if (secondValue != 2f)
            {
                return retVal;
            }
            if (((var >= 0f) && (var <= 590f)) || ((var >= 991f) && (var <= 999f)))
            {
                // Inside this branch, only values from 991 to 999 are above 989.
                if (var > 989f)
                {
                    var -= 390f;
                }
                return 1;
            }
            if ((var >= 600f) && (var <= 990f))
            {
                var += 100f;
                retVal = 1;
            }
            return retVal;
        }

        /// <summary>
        /// Logs cmd, queues it in ListCmd through ListInsert, then calls ListRemove. Result is set
        /// only on failure: 0x40000000 when the insert fails, and 0x80000000 when ListRemove
        /// returns false or throws. A thrown exception is also shown in a message box. On success,
        /// Result keeps its incoming value.
        /// </summary>
        public static bool InterIso_spedisciComando(string cmd, ref uint Result)
        {
            beldenoISOClass.ReportCmd("spedisciComando: " + cmd, true);
            if (!ListInsert(ref cmd))
            {
                Result = 0x40000000;
                return false;
            }
            try
            {
                beldenoISOClass.ReportCmd("ListRemove 2", true);
                if (!ListRemove())
                {
                    Result = 0x80000000;
                    return false;
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show("InDLL3:" + exception.Message);
                Result = 0x80000000;
                return false;
            }
            return true;
        }

        /// <summary>
        /// BIARC_GetBiarcString fills up to two null-terminated ASCII buffers of 100 bytes. Its
        /// return value is the count to send and must not exceed 2, the size of segments. A buffer
        /// with no terminator is read over all 100 bytes.
        /// </summary>
        public static unsafe bool InterIso_scaricaBiarco(ref uint Result)
        {
            StringBuilder builder = new StringBuilder();
            string[] segments = new string[2];
            byte[] buffer1 = new byte[100];
            byte[] buffer2 = new byte[100];
            int count;
            // Both arrays stay pinned while the native call writes through the pointers.
            fixed (byte* ptr1 = buffer1)
            {
                fixed (byte* ptr2 = buffer2)
                {
                    count = InterIso.BIARC_GetBiarcString(ptr1, ptr2);
                }
            }
            if (count > 0)
            {
                builder.Clear();
                // Each byte becomes the char with the same code, up to the first zero. Both
                // buffers are decoded and checked for G01 before count is used.
                for (int i = 0; i < buffer1.Length; i++)
                {
                    if (buffer1[i] == 0)
                    {
                        break;
                    }
                    builder.Append(Convert.ToChar(buffer1[i]));
                }
                segments[0] = Convert.ToString(builder);
                if (segments[0].Contains("G01"))
                {
                    beldenoISOClass.fCountG1Biarc++;
                }
                builder.Clear();
                for (int j = 0; j < buffer2.Length; j++)
                {
                    if (buffer2[j] == 0)
                    {
                        break;
                    }
                    builder.Append(Convert.ToChar(buffer2[j]));
                }
                segments[1] = Convert.ToString(builder);
                if (segments[1].Contains("G01"))
                {
                    beldenoISOClass.fCountG1Biarc++;
                }
                // Segments are sent in order, and sending stops at the first failure, which
                // returns false with Result set by InterIso_spedisciComando.
                for (short k = 0; k < count; k = (short) (k + 1))
                {
                    beldenoISOClass.ReportCmd("spedisci 3 " + k.ToString(), true);
                    if (!InterIso_spedisciComando(segments[k], ref Result))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Pushes the current posX and posY into the interpolator, sending each finished biarc
        /// through InterIso_scaricaBiarco. If the interpolator is empty and fAddPoint is set, the
        /// last G0 end point is pushed first, so a new chain starts there. Result is reset to 0,
        /// and the method returns false when a send fails.
        /// </summary>
        public static bool InterIso_gestioneAggiuntaPunto(ref uint Result)
        {
            bool retry;
            bool sendOk;
            Result = 0;
            if (InterIso.BIARC_IsEmpty() && fAddPoint)
            {
                // fAddPoint is cleared before pushing, so the start point is added once per G0 or
                // feed change.
                fAddPoint = false;
                retry = false;
                sendOk = true;
                do
                {
                    // Return code 2 means the same point must be offered again with retry set.
                    // The loop therefore repeats only while retry is true and every send succeeded.
                    // Any other code, including one not listed, ends the loop after one pass.
                    switch (InterIso.BIARC_AddPoint(beldenoISOClass.last_g0_posX, beldenoISOClass.last_g0_posY, retry))
                    {
                        // Codes 1, 2 and 4 send a finished biarc, and code 5 drains the whole
                        // queue. Codes 0 and 3 send nothing.
                        case 0:
                            continue;

                        case 1:
                            sendOk = InterIso_scaricaBiarco(ref Result);
                            continue;

                        case 2:
                            sendOk = InterIso_scaricaBiarco(ref Result);
                            retry = true;
                            continue;

                        case 3:
                            retry = false;
                            continue;

                        case 4:
                            sendOk = InterIso_scaricaBiarco(ref Result);
                            retry = false;
                            continue;

                        case 5:
                            sendOk = InterIso_gestioneSvuotamentoBuffer(ref Result);
                            retry = false;
                            continue;
                    }
                }
                while (retry & sendOk);
                if (!sendOk)
                {
                    return sendOk;
                }
            }
            retry = false;
            sendOk = true;
            do
            {
                // Uses the same code handling as the start-point loop, now for the current
                // position. Tangency is still reapplied below even after a failed send.
                switch (InterIso.BIARC_AddPoint(posX, posY, retry))
                {
                    case 0:
                        continue;

                    case 1:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        continue;

                    case 2:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        retry = true;
                        continue;

                    case 3:
                        retry = false;
                        continue;

                    case 4:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        retry = false;
                        continue;

                    case 5:
                        sendOk = InterIso_gestioneSvuotamentoBuffer(ref Result);
                        retry = false;
                        continue;
                }
            }
            while (retry & sendOk);
            // Tangency is reapplied from the global setting after each point.
            InterIso.BIARC_SetTangenza(beldenoISOClass.fTangenzialitaOn);
            return sendOk;
        }

        /// <summary>
        /// Calls BIARC_EmptyQueue repeatedly and sends a biarc for codes 1, 2, 4 and 7. The loop
        /// ends on code 6 or 7 or when a send fails. Codes 0 and 3, and any code not listed, just
        /// ask again. Result is reset to 0 first. The return value is the last send outcome, which
        /// is true if nothing was sent.
        /// </summary>
        public static bool InterIso_gestioneSvuotamentoBuffer(ref uint Result)
        {
            bool lastSendOk;
            Result = 0;
            bool draining = true;
            bool sendOk = true;
            // The non-short-circuit & in the loop condition assigns lastSendOk on every pass,
            // including the pass where draining turns false.
            do
            {
                switch (InterIso.BIARC_EmptyQueue())
                {
                    case 0:
                        continue;

                    case 1:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        continue;

                    case 2:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        continue;

                    case 3:
                        continue;

                    case 4:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        continue;

                    case 6:
                        draining = false;
                        continue;

                    case 7:
                        sendOk = InterIso_scaricaBiarco(ref Result);
                        draining = false;
                        continue;
                }
            }
            while (draining & (lastSendOk = sendOk));
            return lastSendOk;
        }

        /// <summary>
        /// Keeps cmd only up to its first CR or LF, writes that back through the ref, and adds it
        /// to ListCmd with one CRLF. "G01 X1\r\nG01 X2" is stored as "G01 X1\r\n". Any exception
        /// returns false.
        /// </summary>
        public static bool ListInsert(ref string cmd)
        {
            try
            {
                char[] separator = new char[2];
                separator[0] = '\r';
                separator[1] = '\n';
                int index = cmd.IndexOfAny(separator);
                if (index >= 0)
                {
                    cmd = cmd.Substring(0, index);
                }
                ListCmd.Add(cmd + "\r\n");
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Finds the centre of an arc of radius rag from (xi, yi) to (xf, yf). Both coordinates of
        /// the result are multiplied by 10000 and truncated to int. The radius and the half chord
        /// are rounded to two decimals. The sign of rag together with con picks the side of the
        /// chord the centre lies on.
        /// </summary>
        public static System.Drawing.Point Centro_Raggio(double rag, double xi, double xf, double yi, double yf, short con)
        {
            double tmp;
            Point point = new Point
            {
                X = 0,
                Y = 0
            };
            rag = Math.Round(rag, 2);
            double dx = xf - xi;
            double dy = yf - yi;
            double halfChord = Math.Sqrt((dx * dx) + (dy * dy)) / 2.0;
            halfChord = Math.Round(halfChord, 2);
            // A radius shorter than half the chord is raised to it, keeping its sign, so the
            // centre falls on the chord midpoint. From (0,0) to (10,0) the half chord is 5, so rag
            // 3 becomes 5, and the centre is (5,0), returned as (50000, 0).
            if ((rag < halfChord) && (rag > -halfChord))
            {
                rag = (rag / Math.Abs(rag)) * halfChord;
            }
            if ((tmp = rag) < 0.0)
            {
                tmp = -tmp;
            }
            // Worked case: from (0,0) to (24,0) with rag 13, the half chord is 12 and perp is
            // sqrt(169 - 144) = 5. With con 0, side is -1 and the centre is (12, -5), returned as
            // (120000, -50000). With con 1, the centre is (12, 5).
            if ((tmp >= halfChord) && (halfChord > 0.0))
            {
                double side;
                double angle = Math.Atan2(dy, dx);
                // This projection equals the half chord length. perp is the perpendicular offset
                // sqrt(r² - h²) from the midpoint.
                double halfProj = ((dx * Math.Cos(angle)) + (dy * Math.Sin(angle))) / 2.0;
                halfProj = Math.Round(halfProj, 2);
                double perp = Math.Sqrt((rag * rag) - (halfProj * halfProj));
                perp = Math.Round(perp, 2);
                if (con == 0)
                {
                    // With con 0 the side is opposite to the sign of rag, and with con 1 it
                    // matches it.
                    side = -rag / Math.Abs(rag);
                }
                else
                {
                    side = rag / Math.Abs(rag);
                }
                tmp = (((halfProj * Math.Cos(angle)) - ((side * perp) * Math.Sin(angle))) + xi);
                // Scaled values must fit an int, so coordinates stay within about ±214748 units.
                point.X = (int) (tmp * 10000.0);
                tmp = ((((side * perp) * Math.Cos(angle)) + (halfProj * Math.Sin(angle))) + yi);
                point.Y = (int) (tmp * 10000.0);
            }
            else
            {
                // When start and end coincide, the half chord is 0 and the start point itself is
                // returned as the centre.
                rag = halfChord;
                tmp = xi;
                point.X = (int) (tmp * 10000.0);
                tmp = yi;
                point.Y = (int) (tmp * 10000.0);
            }
            return point;
        }

        /// <summary>
        /// Returns the start and end angles of the arc in X and Y, in radians multiplied by 10000
        /// and truncated. The centre comes from Centro_Raggio and is divided back by 10000. Adding
        /// or subtracting 2π makes the start angle at least the end angle for con 1, and at most
        /// the end angle for con 0.
        /// </summary>
        public static System.Drawing.Point InfoArco(double rag, double xi, double xf, double yi, double yf, short con)
        {
            double startAngle = 0.0;
            double endAngle = 0.0;
            Point angles = new Point();
            Point centre = Centro_Raggio(rag, xi, xf, yi, yf, con);
            double cy = centre.Y / 10000f;
            double cx = centre.X / 10000f;
            try
            {
                startAngle = Math.Atan2(yi - cy, xi - cx);
                endAngle = Math.Atan2(yf - cy, xf - cx);
            }
            catch
            {
            }
            if ((con == 1) && (startAngle < endAngle))
            {
                startAngle += 6.2831853;
            }
            if ((con == 0) && (startAngle > endAngle))
            {
                startAngle -= 6.2831853;
            }
            // Both angles are then turned a quarter turn, backward for a decreasing sweep and
            // forward otherwise. For centre (12,-5) from (0,0) to (24,0) with con 0, the raw
            // angles are about 2.7468 and 0.3948. The start becomes -3.5364, then both gain π/2,
            // giving about (-19655, 19655).
            if (endAngle < startAngle)
            {
                startAngle -= 1.570796325;
                endAngle -= 1.570796325;
            }
            else
            {
                startAngle += 1.570796325;
                endAngle += 1.570796325;
            }
            angles.X = (int) (startAngle * 10000.0);
            angles.Y = (int) (endAngle * 10000.0);
            return angles;
        }

        /// <summary>
        /// Returns true when a1 and a2 differ by strictly less than toll, with the difference taken
        /// in float. InToll(1f, 1.05f, 0.1f) is true, while a difference equal to toll gives false.
        /// </summary>
        public static bool InToll(float a1, float a2, float toll)
        {
            return (Math.Abs((double) (a1 - a2)) < toll);
        }
    }
}
