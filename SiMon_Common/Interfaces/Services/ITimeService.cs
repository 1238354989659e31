/*
 * Supplies the current time behind an interface that callers can replace.
 */
namespace SiMon_Common.Interfaces.Services;

public interface ITimeService
{
    DateTime GetCurrentTime();
}
