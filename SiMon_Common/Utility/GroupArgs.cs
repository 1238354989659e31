/*
 * Menu arguments adding no data; Default returns a new instance.
 */
namespace SiMon_Common.Utility;

public class GroupArgs : MenuArgs
{
    public GroupArgs() { }

    public static GroupArgs Default => new GroupArgs();
}
