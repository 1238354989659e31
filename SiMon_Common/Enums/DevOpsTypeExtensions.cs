/*
 * Treats Basic and BasicUltra as basic DevOps types; Admin and any undefined numeric value count
 * as not basic.
 */
using SiMon_Common.Enums;

namespace SiMon_Common.Enums;

public static class DevOpsTypeExtensions
{
  public static bool IsBasicDevOps(this DevOpsType devOpsType) => devOpsType == DevOpsType.Basic || devOpsType == DevOpsType.BasicUltra;
}
