/*
 * An empty record sent as a signal; it carries no data.
 */
namespace PelroVan.WPF.Login.Messages
{
    public record EnableBackOptionMessage
    {
        public EnableBackOptionMessage()
        {
        }
    }
}
