/*
 * Extends DialogColor by keeping the WPF Color passed in and returning it unchanged.
 */
using System.Windows.Media;
using SiMon_Common.Models;

namespace PelroVan.WPF.Models;

public class WindowsDialogColor(Color color) : DialogColor(color)
{
	private readonly Color _Color = color;

	public Color GetColor() => _Color;
}
