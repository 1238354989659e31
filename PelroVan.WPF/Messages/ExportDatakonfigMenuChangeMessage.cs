/*
 * Carries which export menu type a receiver should switch to, fixed once at construction.
 */
using PelroVan.WPF.Enums;

namespace PelroVan.WPF.Messages
{
	public class ExportDatakonfigMenuChangeMessage
	{
		public ExportDatakonfigMenuType ChangeToMenu { get;  }

		public ExportDatakonfigMenuChangeMessage(PelroVan.WPF.Enums.ExportDatakonfigMenuType changeTo)
		{
			ChangeToMenu = changeTo;
		}
	}
}
