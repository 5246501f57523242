// Stands in for the DotNetNuke platform's DotNetNuke.UI.Skins.Controls.ModuleMessage (its message type enum).
namespace DotNetNuke.UI.Skins.Controls
{
    public class ModuleMessage
    {
        public enum ModuleMessageType
        {
            GreenSuccess,
            YellowWarning,
            RedError,
            BlueInfo
        }
    }
}
