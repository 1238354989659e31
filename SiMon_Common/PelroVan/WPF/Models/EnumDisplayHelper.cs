/*
 * Pairs an enum value with its display text in an observable object whose generated Value and
 * DisplayText properties raise change notifications. An extension lets a list of these pairs be
 * filled straight from a value and its text.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.Generic;


namespace PelroVan.WPF.Models;

public partial class EnumDisplayHelper<TEnum> : ObservableObject where TEnum : Enum
{
	[ObservableProperty]
	private TEnum _Value;
	[ObservableProperty]
	private string _DisplayText = string.Empty;

	public EnumDisplayHelper(TEnum value, string displayText)
	{
		Value = value;
		DisplayText = displayText;
	}
}

public static class EnumDisplayHelperExtensions
{
	/// <summary>
	/// Allows collection-initializer syntax like { MyEnum.A, "A text" } on such lists.
	/// </summary>
	public static void Add<TEnum>(this List<EnumDisplayHelper<TEnum>> items, TEnum value, string displayText) where TEnum : Enum
	{
		items.Add(new(value, displayText));
	}
}
