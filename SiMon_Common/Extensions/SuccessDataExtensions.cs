/*
 * Wraps any value in a OneOf Success<T> so it can be returned as a success result.
 */
namespace SiMon_Common.Extensions;
using OneOf.Types;

public static class SuccessDataExtensions
{
    public static Success<T> AsSuccess<T>(this T successResult) => new Success<T>(successResult);
}
