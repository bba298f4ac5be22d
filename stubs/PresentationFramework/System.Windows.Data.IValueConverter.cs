// Part of the test-only PresentationFramework stand-in: System.Windows.Data.IValueConverter, implemented by the program's converters.
namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture);
        object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture);
    }
}
