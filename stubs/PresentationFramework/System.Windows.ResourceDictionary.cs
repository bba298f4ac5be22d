// Part of the test-only PresentationFramework stand-in: System.Windows.ResourceDictionary, the base of the program's resource dictionaries.
namespace System.Windows
{
    public class ResourceDictionary { }
}
