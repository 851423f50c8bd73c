// COIL: the coil (pedana) parameter block sent with SetCoilTab and saved in the <COIL> section of
// configurazione.xml (LansaTra.SezCoil). Written from its users; ushort as SezCoil reads them.
namespace dorvoNix
{
    public class COIL
    {
        public ushort fTolleranzaPeso;
        public ushort fRampaPeso;
        public ushort fTempoControlloPeso;
        public ushort fCorrezioneMantenimentoPeso;
        public ushort fTempoStabilQuota;
        public ushort fRealAdc;
        public ushort fScalaAdc;
        public ushort fScalaPwm;
    }
}
