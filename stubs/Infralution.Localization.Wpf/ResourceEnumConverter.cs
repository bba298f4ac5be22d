// Stand-in for Infralution.Localization.Wpf (ResourceEnumConverter): an enum converter that reads each value's
// display text from a ResourceManager under the key "<EnumType>_<Value>" and converts both ways.
using System;
using System.ComponentModel;
using System.Globalization;
using System.Resources;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.infralution.com/wpf/localization", "Infralution.Localization.Wpf")]

namespace Infralution.Localization.Wpf
{
    public class ResourceEnumConverter : EnumConverter
    {
        private readonly ResourceManager _resourceManager;

        public ResourceEnumConverter(Type type, ResourceManager resourceManager) : base(type)
        {
            _resourceManager = resourceManager;
        }

        // The display text of an enum value through the converter its type declares, or its name when it has none.
        public static string ConvertToString(Enum value)
        {
            if (value == null) return null;
            return TypeDescriptor.GetConverter(value.GetType()) is ResourceEnumConverter converter
                ? (string)converter.ConvertTo(null, CultureInfo.CurrentUICulture, value, typeof(string))
                : value.ToString();
        }

        private string GetText(CultureInfo culture, object value) =>
            _resourceManager?.GetString($"{EnumType.Name}_{value}", culture) ?? value.ToString();

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value != null && value.GetType() == EnumType)
                return GetText(culture, value);
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string text)
                foreach (var member in Enum.GetValues(EnumType))
                    if (string.Equals(GetText(culture, member), text, StringComparison.CurrentCultureIgnoreCase))
                        return member;
            return base.ConvertFrom(context, culture, value);
        }
    }
}
