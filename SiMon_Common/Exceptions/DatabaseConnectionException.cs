/*
 * Exception for database connection failures that carries only a message, with no inner exception.
 */
namespace SiMon_Common.Exceptions
{
   public class DatabaseConnectionException : Exception
   {
      public DatabaseConnectionException( string message ) : base(message)
      {
      }
   }
}
