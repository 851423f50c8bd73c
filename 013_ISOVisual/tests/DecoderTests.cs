using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace ISOVisual.Tests
{
    /// <summary>The error Decoder form: a 64-bit mask (T1110) or one ';' error record (EI boards).</summary>
    [Collection("X display")]
    public class DecoderTests
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        static string[] Decode(Decoder d)
        {
            typeof(Decoder).GetMethod("button1_Click", Any).Invoke(d, new object[] { d, EventArgs.Empty });
            return ((ListBox)typeof(Decoder).GetField("listBox1", Any).GetValue(d)).Items.Cast<string>().ToArray();
        }

        [Fact]
        public void BitMaskListsEachSetBit()
        {
            using (Decoder d = new Decoder(18UL))
                Assert.Equal(new[] { "1 : Fault asse Y", "4 : Errore Inseguimento Asse X" }, Decode(d));
        }

        [Fact]
        public void RecordAddsTheDetailOfItsCode()
        {
            // System event (process -1), code ERR_CONFIG with detail 2 = ERRCONFIG_USR.
            using (Decoder d = new Decoder("3;-1;1;2;0;0"))
                Assert.EndsWith(" - ERRCONFIG_USR", Decode(d).Single());
            // A driver process of a LIN board: the LIN fault code lists the driver fault bits of the second parameter.
            int lin = (int)dorvoNix.beldenoISOClass.TBoardType.CARD_ISOMOTION_LIN;
            int fault = (int)dorvoNix.beldenoISOClass.e_errors_lin.error_lin_driver;
            using (Decoder d = new Decoder(lin + ";4;" + fault + ";1;5;0"))
                Assert.EndsWith(" - ERR_FAULT_DRIVER - ERR_Power_VM - ERR_Communication_SPI", Decode(d).Single());
        }
    }
}
