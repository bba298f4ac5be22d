// Part of the test-only PresentationFramework stand-in: Microsoft.Win32's file dialogs, standing for a user who accepts
// the suggested file (its name in the initial folder); an open dialog only accepts a file that exists.
using System.IO;

namespace Microsoft.Win32
{
    public abstract class CommonDialog
    {
        public abstract bool? ShowDialog();
    }

    public abstract class FileDialog : CommonDialog
    {
        public string Filter { get; set; }
        public string FileName { get; set; } = "";
        public string InitialDirectory { get; set; }
        protected virtual bool Accepts(string path) => true;
        public override bool? ShowDialog()
        {
            var path = Path.Combine(InitialDirectory ?? "", FileName ?? "");
            if (string.IsNullOrEmpty(FileName) || !Accepts(path)) return false;
            FileName = path;
            return true;
        }
    }

    public sealed class SaveFileDialog : FileDialog { }

    public sealed class OpenFileDialog : FileDialog
    {
        protected override bool Accepts(string path) => File.Exists(path);
    }
}
