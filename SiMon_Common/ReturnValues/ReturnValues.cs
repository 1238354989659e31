/*
 * Result types for input dialogs, each holding one of: the entered value or values, a Cancelled
 * marker, or an Invalid outcome, generated through OneOf.
 */
using OneOf;
using SiMon_Classes;

namespace SiMon_Common.ReturnValues
{
	public class Cancelled
	{
		public static readonly Cancelled Default = new();
	}

	[GenerateOneOf]
	public partial class InputDialogResult : OneOfBase<string, Cancelled, Invalid>
	{

	}

	[GenerateOneOf]
	public partial class MultipleInputDialogResult : OneOfBase<List<string>, Cancelled, Invalid>
	{

	}

	[GenerateOneOf]
	public partial class MultipleInputTupleDialogResult : OneOfBase<List<(string, string)>, Cancelled, Invalid>
	{

	}

}
