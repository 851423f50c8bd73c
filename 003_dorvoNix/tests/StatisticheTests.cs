/*
 * Checks that the statistics counters held on beldenoISOClass survive a round trip through its
 * three statistics outputs: the log with a dated section, the daily CSV record and the per-job
 * CSV. Each test first calls inOpenCnc on a fresh folder from Comune.Cartella and only then reads
 * the STATISTICFILE paths. It then sets counters, saves, zeroes them and loads them back. The
 * counters are static and shared between tests, so each test sets every value it later asserts.
 */
using System;
using System.IO;
using Xunit;

namespace dorvoNix.Tests
{
    public class StatisticheTests
    {
        [Fact]
        public void StatisticLog_SalvatoELettoNellaSezioneDiOggi()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            // The folder holding STATISTICFILE is created before SaveStat, so the save has a place
            // to write.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(beldenoISOClass.STATISTICFILE)));
            beldenoISOClass.statistiche.workCounter = 7;
            beldenoISOClass.statistiche.workTime = 3600;
            beldenoISOClass.statistiche.workX = 123;
            beldenoISOClass.SaveStat();
            // Zeroing after the save means the asserts below can pass only if LoadStat reads 7,
            // 3600 and 123 back from the file.
            beldenoISOClass.statistiche.workCounter = 0;
            beldenoISOClass.statistiche.workTime = 0;
            beldenoISOClass.statistiche.workX = 0;

            beldenoISOClass.LoadStat();
            Assert.Equal(7, beldenoISOClass.statistiche.workCounter);
            Assert.Equal(3600, beldenoISOClass.statistiche.workTime);
            Assert.Equal(123, beldenoISOClass.statistiche.workX);
            // The saved text holds a section headed by today's short date in square brackets.
            Assert.Contains("[" + DateTime.Now.ToShortDateString() + "]", File.ReadAllText(beldenoISOClass.STATISTICFILE));
        }

        [Fact]
        public void StatisticRecordCsv_StessoGiornoRiprendeIContatori()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            string csv = beldenoISOClass.STATISTICFILECSV;
            // The list is emptied so that the only older row in the saved CSV is the 01/01/2001
            // one added next.
            beldenoISOClass.statisticheList.Clear();
            beldenoISOClass.statisticheList.Add("01/01/2001,1,2,3,4,5,6,7,8,9,10,11,");
            beldenoISOClass.statistiche.workCounter = 4;
            beldenoISOClass.statistiche.workY = 55;
            beldenoISOClass.statistiche.outputOnOffCounter[2] = 9;
            beldenoISOClass.SaveListStat(csv);

            // The expected layout is the header line, then the older row, then today's row
            // starting with the date and workCounter 4.
            string[] righe = File.ReadAllLines(csv);
            Assert.StartsWith("date,Count,Time", righe[0]);
            Assert.StartsWith("01/01/2001,", righe[1]);
            Assert.StartsWith(DateTime.Now.ToShortDateString() + ",4,", righe[2]);

            beldenoISOClass.statistiche.workCounter = 0;
            beldenoISOClass.statistiche.workY = 0;
            beldenoISOClass.statistiche.outputOnOffCounter[2] = 0;
            // Today's row is found in the file, so its values become the current counters again
            // instead of starting from zero.
            beldenoISOClass.LoadListStat(csv);
            Assert.Equal(4, beldenoISOClass.statistiche.workCounter);
            Assert.Equal(55, beldenoISOClass.statistiche.workY);
            Assert.Equal(9, beldenoISOClass.statistiche.outputOnOffCounter[2]);
            // today's row is taken out of the list (the next save appends it again); the older day stays
            Assert.Single(beldenoISOClass.statisticheList);
            Assert.True(beldenoISOClass.statAppend);
        }

        [Fact]
        public void StatisticRecordCsv_NuovoGiornoAzzera()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            string csv = beldenoISOClass.STATISTICFILECSV;
            // The file has a header and a single row from an older day, with no row for today.
            File.WriteAllLines(csv, new[] { "date,Count", "01/01/2001,5,6,7,8,9,10,11,12,13,14,15," });
            beldenoISOClass.statistiche.workCounter = 3;
            // Without a row for today the counters start again from zero, statAppend is false and
            // only the old row is listed.
            beldenoISOClass.LoadListStat(csv);
            Assert.Equal(0, beldenoISOClass.statistiche.workCounter);
            Assert.False(beldenoISOClass.statAppend);
            Assert.Single(beldenoISOClass.statisticheList);
        }

        [Fact]
        public void StatisticCsv_UnaRigaPerLavoroEPoiAzzera()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            beldenoISOClass.statisticheSingle.workCounter = 1;
            beldenoISOClass.statisticheSingle.workTime = 42;
            beldenoISOClass.SaveListStatSingle(beldenoISOClass.STATISTICFILECSVSINGLE);
            string[] righe = File.ReadAllLines(beldenoISOClass.STATISTICFILECSVSINGLE);
            Assert.Equal(2, righe.Length);
            Assert.StartsWith(DateTime.Now.ToShortDateString() + ",1,42,", righe[1]);
            Assert.Equal(0, beldenoISOClass.statisticheSingle.workTime);
        }
    }
}
