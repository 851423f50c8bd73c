// Types Form1 uses that were not in the repository, written from their callers:
// eIsoPorta (the COM port argument of inOpenCncDebug; a negative port lets dorvoNix search it)
// and FILTRO (the speed filter of "Load point run", one per axis, fed one sample at a time).
using System.Collections.Generic;

namespace ISOVisual
{
    public enum eIsoPorta
    {
        PT_AUTO = -1
    }

    /// <summary>
    /// Moving average over the last <c>level</c> samples (option.ini [SCOPE] Filtro).
    /// </summary>
    public class FILTRO
    {
        private readonly Queue<double> campioni = new Queue<double>();
        private readonly int livello;
        private double somma;

        public FILTRO(int level)
        {
            livello = level < 1 ? 1 : level;
        }

        public double Add(double valore)
        {
            campioni.Enqueue(valore);
            somma += valore;
            if (campioni.Count > livello) somma -= campioni.Dequeue();
            return somma / campioni.Count;
        }
    }
}
