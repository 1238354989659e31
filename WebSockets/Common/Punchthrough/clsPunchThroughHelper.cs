using Newtonsoft.Json;

namespace WebSockets.Common.Punchthrough
{
    /// <summary>
    /// One step of the TCP punch-through between a viewer and a host, sent through the router as the "v" of a
    /// "tcppunch" message: the viewer sends step 1, the router makes it step 2 with the viewer's external endpoint
    /// and hands it to the host, the host answers step 3, the router makes it step 4 with the host's external
    /// endpoint and sends it to both.
    /// </summary>
    public class clsPunchThroughHelper
    {
        public int CurrentStep { get; set; }
        public string ClientID { get; set; }
        public string ClientExternalIP { get; set; }
        public int ClientExternalPort { get; set; }
        public string HostExternalIP { get; set; }
        public int HostExternalPort { get; set; }

        public void SetStep2(string clientID)
        {
            CurrentStep = 2;
            ClientID = clientID;
        }

        public void SetStep4()
        {
            CurrentStep = 4;
        }

        public string GetFormatedInfo()
        {
            return "Punchthrough step " + CurrentStep + " client " + ClientID
                + " client external " + ClientExternalIP + ":" + ClientExternalPort
                + " host external " + HostExternalIP + ":" + HostExternalPort;
        }

        public static string Serialize<T>(T value) => JsonConvert.SerializeObject(value);

        public static T Deserialize<T>(string text) => JsonConvert.DeserializeObject<T>(text);
    }
}
