// Part of the test-only PresentationFramework stand-in: System.Windows.Data.IMultiValueConverter, implemented by the program's multi-value converters.
namespace System.Windows.Data
{
    public interface IMultiValueConverter
    {
        object Convert(object[] values, System.Type targetType, object parameter, System.Globalization.CultureInfo culture);
        object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture);
    }
}
