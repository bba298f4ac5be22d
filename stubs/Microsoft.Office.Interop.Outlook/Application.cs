// Stand-in for the Outlook object model (Microsoft.Office.Interop.Outlook): Outlook is a host program and is not rebuilt.
// Application carries the ProgId that GetObject/CreateObject look for; recipients resolve when they name an address,
// and a shared calendar folder has no window to show here.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlDefaultFolders
    {
        olFolderCalendar = 9
    }

    [ProgId("Outlook.Application")]
    public class Application
    {
        public NameSpace Session { get; } = new NameSpace();
    }

    public class NameSpace
    {
        public Recipient CreateRecipient(string recipientName) => new Recipient(recipientName);

        public MAPIFolder GetSharedDefaultFolder(Recipient recipient, OlDefaultFolders folderType) => new MAPIFolder();
    }

    public class Recipient
    {
        private readonly string _name;

        internal Recipient(string name) { _name = name; }

        public bool Resolve() => !string.IsNullOrWhiteSpace(_name);
    }

    public class MAPIFolder
    {
        public void Display() { }
    }
}
