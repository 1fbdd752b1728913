/*
 * Wraps the platform logger and adds a fixed module prefix to every error, warning and information
 * message, so this module's entries can be told apart.
 */
using Sagede.OfficeLine.Shared;

namespace Meltedor.ShopwareServiceOrders
{
    static class cTracelog
    {
        public static void LogError(string sText)
        {
            Logger.LogError("MELTEDOR-SHOPWARE: " + sText);
        }
        public static void LogWarning(string sText)
        {
            Logger.LogWarning("MELTEDOR-SHOPWARE: " + sText);
        }
        public static void LogInformation(string sText)
        {
            Logger.LogInformation("MELTEDOR-SHOPWARE: " + sText);
        }
    }
}
