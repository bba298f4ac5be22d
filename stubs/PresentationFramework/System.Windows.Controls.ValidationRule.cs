// Part of the test-only PresentationFramework stand-in: System.Windows.Controls.ValidationRule, the base of the program's validation rules.
namespace System.Windows.Controls
{
    public abstract class ValidationRule { }
}
