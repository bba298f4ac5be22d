// Stand-in for Infralution.Localization.Wpf (CultureManager): holds the program's UI culture, sets it on the
// current thread and tells listeners when it changes.
using System;
using System.Globalization;
using System.Linq;
using System.Threading;

namespace Infralution.Localization.Wpf
{
    public static class CultureManager
    {
        private static CultureInfo _uiCulture;

        public static event EventHandler UICultureChanged;

        public static CultureInfo UICulture
        {
            get => _uiCulture ?? Thread.CurrentThread.CurrentUICulture;
            set
            {
                if (Equals(value, _uiCulture)) return;
                _uiCulture = value;
                Thread.CurrentThread.CurrentUICulture = value;
                UICultureChanged?.Invoke(null, EventArgs.Empty);
            }
        }

        // The name of the specific culture of the given language (or any language when none is given) spoken in
        // the given country (region code or name); the language name itself when no culture fits.
        public static string GetCountrySpecializedName(string cultureName, object country)
        {
            var wanted = country?.ToString().Trim();
            if (string.IsNullOrEmpty(wanted)) return cultureName;
            var match = CultureInfo.GetCultures(CultureTypes.SpecificCultures).FirstOrDefault(c =>
            {
                if (!string.IsNullOrEmpty(cultureName) && !string.Equals(c.TwoLetterISOLanguageName, cultureName.Split('-')[0], StringComparison.OrdinalIgnoreCase)) return false;
                RegionInfo region;
                try { region = new RegionInfo(c.Name); } catch (ArgumentException) { return false; }
                return new[] { region.TwoLetterISORegionName, region.ThreeLetterISORegionName, region.EnglishName, region.DisplayName, region.NativeName }
                    .Any(n => string.Equals(n, wanted, StringComparison.OrdinalIgnoreCase));
            });
            return match?.Name ?? cultureName;
        }
    }
}
