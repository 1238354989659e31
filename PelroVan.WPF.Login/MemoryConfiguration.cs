using Microsoft.Extensions.Configuration;

namespace PelroVan.WPF.Login;

/// <summary>
/// Builds in-memory configurations for callers that hand in none.
/// </summary>
public static class MemoryConfiguration
{
    /// <summary>
    /// A configuration without any key, so every read falls back to its default.
    /// </summary>
    public static IConfiguration EmptyConfiguration() => new ConfigurationBuilder().AddInMemoryCollection().Build();
}
