// Stand-in for the CredentialManagement library (CredentialManagement.Credential): a generic credential saved, loaded and deleted
// by target name. On Windows it uses the Windows credential store (advapi32 Cred* calls); elsewhere a store held in this process.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security;

namespace CredentialManagement
{
    public class Credential : IDisposable
    {
        private static readonly Dictionary<string, KeyValuePair<string, string>> ProcessStore = new Dictionary<string, KeyValuePair<string, string>>(StringComparer.OrdinalIgnoreCase);
        private static bool OnWindows => Environment.OSVersion.Platform == PlatformID.Win32NT;

        public Credential() { }

        public Credential(string username, string password, string target)
        {
            Username = username;
            Password = password;
            Target = target;
        }

        public string Target { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        public SecureString SecurePassword
        {
            get
            {
                var s = new SecureString();
                foreach (var c in Password ?? string.Empty) s.AppendChar(c);
                s.MakeReadOnly();
                return s;
            }
            set
            {
                if (value == null) { Password = null; return; }
                var p = Marshal.SecureStringToGlobalAllocUnicode(value);
                try { Password = Marshal.PtrToStringUni(p); }
                finally { Marshal.ZeroFreeGlobalAllocUnicode(p); }
            }
        }

        public bool Save()
        {
            // Off Windows the credential goes only into a static dictionary in this process, which
            // Load, Exists and Delete also use, so it is lost when the process ends and no other
            // process sees it; the library itself always calls the Windows credential store
            // through advapi32 and has no such fallback.
            if (!OnWindows)
            {
                lock (ProcessStore) ProcessStore[Target] = new KeyValuePair<string, string>(Username, Password);
                return true;
            }
            var blob = Password ?? string.Empty;
            var cred = new NativeCredential
            {
                Type = CredTypeGeneric,
                TargetName = Target,
                UserName = Username,
                CredentialBlobSize = blob.Length * 2,
                CredentialBlob = Marshal.StringToCoTaskMemUni(blob),
                Persist = CredPersistLocalMachine
            };
            try { return CredWrite(ref cred, 0); }
            finally { Marshal.ZeroFreeCoTaskMemUnicode(cred.CredentialBlob); }
        }

        public bool Load()
        {
            if (!OnWindows)
            {
                lock (ProcessStore)
                {
                    if (Target == null || !ProcessStore.TryGetValue(Target, out var entry)) return false;
                    Username = entry.Key;
                    Password = entry.Value;
                    return true;
                }
            }
            if (!CredRead(Target, CredTypeGeneric, 0, out var ptr)) return false;
            try
            {
                var cred = Marshal.PtrToStructure<NativeCredential>(ptr);
                Username = cred.UserName;
                Password = cred.CredentialBlobSize > 0 ? Marshal.PtrToStringUni(cred.CredentialBlob, cred.CredentialBlobSize / 2) : string.Empty;
                return true;
            }
            finally { CredFree(ptr); }
        }

        public bool Exists() => new Credential { Target = Target }.Load();

        public bool Delete()
        {
            if (!OnWindows)
                lock (ProcessStore) return Target != null && ProcessStore.Remove(Target);
            return CredDelete(Target, CredTypeGeneric, 0);
        }

        public void Dispose()
        {
            Password = null;
            Username = null;
        }

        private const int CredTypeGeneric = 1;
        private const int CredPersistLocalMachine = 2;

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct NativeCredential
        {
            public int Flags;
            public int Type;
            public string TargetName;
            public string Comment;
            public long LastWritten;
            public int CredentialBlobSize;
            public IntPtr CredentialBlob;
            public int Persist;
            public int AttributeCount;
            public IntPtr Attributes;
            public string TargetAlias;
            public string UserName;
        }

        [DllImport("advapi32.dll", EntryPoint = "CredWriteW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool CredWrite(ref NativeCredential credential, int flags);

        [DllImport("advapi32.dll", EntryPoint = "CredReadW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool CredRead(string target, int type, int flags, out IntPtr credential);

        [DllImport("advapi32.dll", EntryPoint = "CredDeleteW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool CredDelete(string target, int type, int flags);

        [DllImport("advapi32.dll")]
        private static extern void CredFree(IntPtr buffer);
    }
}
