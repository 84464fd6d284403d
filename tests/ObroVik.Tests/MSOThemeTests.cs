using Microsoft.Win32;
using ObroVik.Extensions;
using Xunit;

namespace ObroVik.Tests
{
    public class MSOThemeTests
    {
        // The office 2013 "UI Theme" value 2 is Dark Gray, which picks the painter's colours.
        // The container is only told of later changes, so none is needed here.
        [Fact]
        public void ThemeIndexFollowsOfficeRegistryValue()
        {
            const string KeyName = @"Software\Microsoft\Office\15.0\Common";
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(KeyName))
                key.SetValue("UI Theme", 2, RegistryValueKind.DWord);
            try
            {
                ObdelixMSOTheme theme = new ObdelixMSOTheme(null, OBDELIXHostVersion.v2013);
                Assert.Equal(ThemeColorIndex.DarkGray, theme.ThemeIndex);
            }
            finally
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(KeyName))
                    key.DeleteValue("UI Theme", false);
            }
        }
    }
}
