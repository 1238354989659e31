using SiMon_Common.ReturnValues;

namespace SiMon_Common.Models;

/// <summary>
/// A running SQL Server container, with its stored startup data, as the container list shows it.
/// </summary>
public record RunningContainerDisplayItem(FoundContainerAndData ContainerData);
