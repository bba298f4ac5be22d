using System;
using System.IO;

namespace PartsTests.TalsaRen
{
    // A database folder inside a fresh temp root. The contexts join folder and file name with a
    // backslash, so on Linux the file lands in the root beside the folder; deleting the root takes both.
    internal sealed class TempFolder : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "talsaren-" + Guid.NewGuid().ToString("N"));
        public string Folder { get; }

        public TempFolder()
        {
            Folder = Path.Combine(_root, "db");
            Directory.CreateDirectory(Folder);
        }

        public void Dispose() => Directory.Delete(_root, true);
    }
}
