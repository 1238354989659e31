/*
 * Font weight choices; Normal comes first, so it is the default value 0.
 */
namespace SiMon_Common.Enums
{
    public enum FontWeightSetting
    {
        Normal,
        Light,
        Bold
    }
}
