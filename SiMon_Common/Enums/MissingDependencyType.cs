/*
 * The kinds of missing dependency: a package or a host version.
 */
namespace SiMon_Common.Enums
{
    public enum MissingDependencyType
    {
        Package,
        HostVersion
    }
}
