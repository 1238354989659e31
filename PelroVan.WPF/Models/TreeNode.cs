/*
 * Holds one node of a schema tree: its children, the include kind with a display label, an
 * optional replacement name, and a missing flag.
 */
using System.Collections.ObjectModel;
using SiMon_Classes;

namespace PelroVan.WPF.Models;

public class TreeNode
{
	public ObservableCollection<TreeNode> Children { get; } = [];
	
	public string SchemaName { get; set; }
	
	public IncludeType IncludeType { get; set; }
	
	public string ReadableIncludeType => IncludeType switch
	{
		IncludeType.Include => "Include",
		IncludeType.Button => "Button",
		_ => "Unknown"
	};
	
	public string Replaces { get; set; }

	/// <summary>
	/// A whitespace-only Replaces counts as no replacement.
	/// </summary>
	public bool HasReplaces => !string.IsNullOrWhiteSpace(Replaces);

	public bool IsMissing { get; set; }
}
