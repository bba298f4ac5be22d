// Part of the test-only PresentationFramework stand-in: System.Windows.Data.BindingOperations (collection synchronization only).
using System.Collections;

namespace System.Windows.Data
{
    public static class BindingOperations
    {
        public static void EnableCollectionSynchronization(IEnumerable collection, object lockObject) { }
    }
}
