/*
 * Sends the tracking code of a sales document to the shop order it belongs to. Property 71101
 * gives the KHKVKBelege column that holds the code, and the value "0" turns the transfer off. The
 * order number comes from the document's USER_jaldetoWebshopBestellID. Failures are logged and
 * reported as false.
 */
using System;
using Sagede.OfficeLine.Data;
using Sagede.OfficeLine.Engine;
using Meltedor.ShopwareConnector;
using Core = Sagede.Core;

namespace Meltedor.ShopwareServiceOrders
{
    static class cTrackingCode
    {
        /// <summary>
        /// Beim schließen eines Auftrages wird der Versandcode in den Shop übergeben
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="piBelID">ID des Belege</param>
        public static bool UpdateTrackingcode(Mandant poMandant, int piBelID)
        {
            string sFieldname = "";
            string sTrackingcode = "";
            ShopwareConnector.ShopwareConnector oConn;
            int iOrderNo = 0;

            try
            {
                // The value is later used as the column to read from KHKVKBelege, not as data.
                sFieldname = Core.Tools.ConversionHelper.ToString(poMandant.PropertyManager.GetValue(71101));

                //prüdt ob der Versandcode übergeben werden soll
                if (sFieldname == "0")
                {
                    // Returns before the connector is created, so a disabled transfer needs no
                    // shop connection and counts as success.
                    return true;
                }

                //Shopconnector initialisieren
                oConn = new ShopwareConnector.ShopwareConnector();
                // Must precede the update call so the connector uses this client's shop settings.
                oConn.InitMandantNET(poMandant, true);

                //Order nummer holen
                iOrderNo = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("USER_jaldetoWebshopBestellID", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));
                // Documents without a shop order number succeed without any shop call.
                if (iOrderNo > 0)
                {
                    //Tracking String holen
                    sTrackingcode = Core.Tools.ConversionHelper.ToString(poMandant.MainDevice.GenericConnection.Lookup.GetString(sFieldname, "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));

                    //Versandcode übertragen
                    oConn.UpdateOrderTrackingCodeByOrderNumber(iOrderNo, sTrackingcode, true);
                }
            }
            catch (Exception exc)
            {
                // The order number is logged as 0 when the failure happens before it is read.
                cTracelog.LogError(string.Format("Trackingcode | BelID= {0} | OrderNo: {1} | Error: {2}", piBelID, iOrderNo, exc.Message));
                return false;
            }

            oConn = null;
            return true;
        }
    }
}
