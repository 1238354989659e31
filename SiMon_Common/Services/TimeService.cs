/*
 * Supplies the current local time, not UTC, through ITimeService.
 */
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class TimeService
	: ITimeService
{
	public DateTime GetCurrentTime()
	{
		return DateTime.Now;
	}
}
