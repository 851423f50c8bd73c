using System;
using System.IO;
using System.Threading.Tasks;
using Xunit;

// The driver keeps its state in statics: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace dorvoNix.Tests
{
    static class Comune
    {
        /// <summary>A fresh application folder (with the trailing separator the callers pass).</summary>
        public static string Cartella()
        {
            string dir = Path.Combine(Path.GetTempPath(), "dorvoNixTests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "Settings"));
            return dir + Path.DirectorySeparatorChar;
        }

        /// <summary>Runs f and fails the test instead of hanging when it takes longer than ms.</summary>
        public static T Entro<T>(int ms, Func<T> f)
        {
            Task<T> t = Task.Run(f);
            Assert.True(t.Wait(ms), "timed out");
            return t.Result;
        }
    }
}
