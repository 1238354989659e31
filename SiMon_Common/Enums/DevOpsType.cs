/*
 * Three DevOpsType levels with fixed values; DevOpsTypeExtensions counts Basic and BasicUltra as
 * basic.
 */
namespace SiMon_Common.Enums;

public enum DevOpsType
{
    Basic = 0,
    BasicUltra = 1,
    Admin = 2
}
