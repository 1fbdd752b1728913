/*
 * Sends the serial numbers of a sales document's article positions to the shop order the document
 * belongs to. UpdateSeriennummer finds the order through the document's
 * USER_jaldetoWebshopBestellID and walks the positions. For each article listed in
 * jaldetoWebshopArtikel, it joins the serial numbers from KHKVKBelegePositionenSerienNr and asks
 * GetUpdateStringSerienNr for one JSON detail object. The objects are chained into a details
 * payload and sent through the connector's SetPosSerienNr. SqlText doubles quotes in article
 * numbers placed in lookup filters. Any exception is logged through cTracelog and turns the result
 * into false.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Sagede.OfficeLine.Data;
using Sagede.OfficeLine.Engine;
using Sagede.OfficeLine.Wawi.BelegEngine;
using Sagede.OfficeLine.Wawi.Tools;
using Meltedor.ShopwareConnector;
using Core = Sagede.Core;

namespace Meltedor.ShopwareServiceOrders
{
    static class cSeriennummer
    {
        /// <summary>
        /// Es wird die Seriennummer aller Artikel des Auftrages an den Shop übertragen.
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="piBelID">ID des Beleges</param>
        public static bool UpdateSeriennummer(Mandant poMandant, int piBelID)
        {
            // Created inside the try, so every connector failure is caught and logged like the
            // database lookups.
            ShopwareConnector.ShopwareConnector oConn;
            string sSeriennummer = "";
            string sSeriennummernquery = "";
            int iOrderNo = 0;
            int iOrderID = 0;
            string sUpdateString = "";
            string sJsonUpdateString = "";
            int iPosID = 0;
            string sIDS = "";
            // IArray collects the DetailID of each matched article position and is resized one
            // slot at a time.
            int[] IArray = new int[1];
            // iCount stays one ahead of the number of DetailIDs stored: after two matched
            // positions it is 3 and IArray holds two entries.
            int iCount = 1;
            // iPosCount counts every document position, including non-article ones, and supplies
            // the JSON key of each later entry.
            int iPosCount = 0;
            
            try
            {
                //Shopconnector initialisieren
                oConn = new ShopwareConnector.ShopwareConnector();
                // Must run before any connector call so the connector works against this client's
                // shop settings.
                oConn.InitMandantNET(poMandant, true);

                // Reads property 71365 three times. The condition reduces to "value is -1, -2 or
                // -3", so every other value skips the whole transfer and still returns true.
                if (!(!Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71365)).Equals(-1) && !Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71365)).Equals(-2)) || Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71365)).Equals(-3))
                {
                    // The shop order number stored on the document; 0 or no value means the
                    // document has no shop order and nothing is sent.
                    iOrderNo = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("USER_jaldetoWebshopBestellID", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));
                    if (iOrderNo > 0)
                    {
                        // Any value that passed the first check is negative, so this test holds
                        // for every case that reaches it.
                        if (Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71365)) < 0)
                        {
                            // OrderID is the key SetPosSerienNr is called with, and it also
                            // appears in the error log.
                            iOrderID = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("OrderID", "jaldetoWebshopBelege", string.Format("Mandant={0} AND ID={1}", poMandant.Id, iOrderNo)));
                            Beleg oBeleg = new Beleg(poMandant, Erfassungsart.NormaleVerkaufsabrechnung);
                            oBeleg.Load(piBelID);

                            foreach (BelegPosition oPos in oBeleg.Positionen)
                            {
                                // Both values are reset per position, so a non-article position
                                // leaves sUpdateString empty and adds nothing at the check after
                                // the counter.
                                sSeriennummer = "";
                                sUpdateString = "";
                                if (oPos.Positionstyp == Positionstyp.Artikelposition)
                                {
                                    // Only articles the shop knows get an entry; the article
                                    // number is quoted and passed through SqlText for the filter.
                                    if (Core.Tools.ConversionHelper.ToString(poMandant.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", string.Format("Mandant={0} AND Artikelnummer='{1}'", poMandant.Id, SqlText(oPos.Artikelnummer)))) != "")
                                    {
                                        // SQL expression that concatenates all serial numbers of
                                        // the position with a leading ';' and strips the first
                                        // character with STUFF, so rows A1 and B2 give "A1;B2".
                                        sSeriennummernquery = "STUFF((SELECT ';' + Seriennummer FROM KHKVKBelegePositionenSerienNr WHERE BelPosID=S.BelPosID FOR XML PATH('')),1,1,'')";
                                        sSeriennummer = Core.Tools.ConversionHelper.ToString(poMandant.MainDevice.GenericConnection.Lookup.GetString(sSeriennummernquery, "KHKVKBelegePositionenSerienNr S", string.Format("Mandant={0} AND BelPosID={1}", poMandant.Id, oPos.Handle)));
                                        // Matches the shop detail row by order number, article
                                        // number and variant handle.
                                        iPosID = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", string.Format("Mandant={0} AND ID={1} AND Bestellnummer='{2}' AND AuspraegungID={3}", poMandant.Id, iOrderNo, SqlText(oPos.Artikelnummer), oPos.AuspraegungsHandle)));
                                        // The first resize uses size 1 and keeps the initial slot,
                                        // so IArray[0] receives the first DetailID.
                                        Array.Resize(ref IArray, iCount);
                                        IArray[iCount - 1] = iPosID;

                                        if (sSeriennummer != "")
                                        {
                                            // Because sUpdateString is empty here, the result is a
                                            // single object such as
                                            // {"id":15,"attribute":{"attribute6":"A1;B2"}}.
                                            sUpdateString = GetUpdateStringSerienNr(sUpdateString, iPosID, sSeriennummer, iPosCount, 1);
                                        }
                                        else
                                        {
                                            // Without serial numbers, only the detail id is sent,
                                            // e.g. {"id":15}.
                                            sUpdateString = GetUpdateStringSerienNr(sUpdateString, iPosID, sSeriennummer, iPosCount, 2);
                                        }

                                        iCount += 1;
                                    }
                                }
                                                              
                                // Incremented before use, so the first position has key 1. With a
                                // text position followed by two articles, the second article is
                                // keyed "3".
                                iPosCount += 1;
                                if (sUpdateString != "")
                                {
                                    if (sJsonUpdateString == "")
                                    {
                                        // The first entry opens the wrapper and becomes the value
                                        // of "detail" without its own key.
                                        sJsonUpdateString = "{\"details\":{\"detail\":" + sUpdateString;
                                    }
                                    else
                                    {
                                        // Later entries are appended as ,"<iPosCount>":{...}
                                        // inside the same details object.
                                        sJsonUpdateString = sJsonUpdateString + ",\"" + iPosCount.ToString() + "\":" + sUpdateString;
                                    }
                                }
                            }
                            oBeleg = null;

                            // IArray[0] is still 0 when no article position was matched, so the
                            // comparison with the order's other rows is skipped.
                            if (IArray[0] > 0)
                            {
                                // Joins the iCount - 1 stored DetailIDs into a comma list for the
                                // NOT IN filter.
                                for (int i = 0; i < iCount - 1; i++)
                                {
                                    if (sIDS == "")
                                    {
                                        sIDS = Core.Tools.ConversionHelper.ToString(IArray[i]);
                                    }
                                    else
                                    {
                                        sIDS = sIDS + "," + Core.Tools.ConversionHelper.ToString(IArray[i]);
                                    }
                                }

                                string sQuery = string.Format("SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID={0} AND DetailID NOT IN({1})", iOrderNo, sIDS);
                                using (IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(sQuery))
                                {
                                    if (reader.Read())
                                    {
                                        sUpdateString = GetUpdateStringSerienNr(sUpdateString, Core.Tools.ConversionHelper.ToInt32(reader.GetInt32("DetailID")), sSeriennummer, iPosCount, 2);
                                    }
                                }
                            }

                            // Nothing is sent unless at least one article position produced an
                            // entry; "}}" closes the details and the outer object.
                            if (sJsonUpdateString != "")
                            {
                                sJsonUpdateString += "}}";
                                //Seriennummern übertragen
                                oConn.SetPosSerienNr(sJsonUpdateString, iOrderID, true);
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // iOrderNo and iOrderID are logged as 0 when the failure happens before they are
                // read.
                cTracelog.LogError(string.Format("Seriennummer | BelID= {0} | OrderNo: {1} | OrderID: {2} | Error: {3}", piBelID, iOrderNo, iOrderID, exc.Message));
                return false;
            }

            oConn = null;
            return true;
        }

        /// <summary>
        /// Erstellt den Updatestring für die Seriennummerübertragung
        /// </summary>
        /// <param name="sUpdateString">String für den Upadte erstellt wird</param>
        /// <param name="iID">ID string</param>
        /// <param name="sSeriennummer"> die zu übertragenden Seriennummern als String</param>
        /// <param name="i">PosID des Detail Strings</param>
        /// <param name="iMode">1=Seriennummer ist vorhanden --- 2= Seriennummer ist nicht vorhanden</param>
        private static string GetUpdateStringSerienNr(string sUpdateString, int iID, string sSeriennummer, int i, int iMode)
        {
            // Builds one JSON object for a detail position, optionally appended to an existing
            // chain of objects. Each dictionary key has the form "name:type", where the type digit
            // selects the formatting. Any iMode other than 1 produces an id-only object.
            string sJsonUpdateString = "";
            Dictionary<string, string> dicValues = new Dictionary<string, string>();
            StringBuilder sbValues = new StringBuilder();

            // Mode 1 writes the id as a number followed by a comma, then the attribute object raw,
            // e.g. {"id":15,"attribute":{"attribute6":"A1;B2"}}.
            if (iMode == 1)
            {
                dicValues.Add("id:2", Core.Tools.ConversionHelper.ToString(iID));
                dicValues.Add("attribute:4", "{\"attribute6\":\"" + sSeriennummer + "\"}");
            }
            else
            {
                dicValues.Add("id:4", Core.Tools.ConversionHelper.ToString(iID));
            }

            foreach (string s in dicValues.Keys)
            {
                // The part after ':' is the type code; a key without ':' would throw here, but
                // both keys used are fixed.
                string[] valuetype = s.Split(new char[] { char.Parse(":") });
                int IValueType = Convert.ToInt16(valuetype[1]);

                // Types 1 and 2 end with a comma because another field is expected to follow;
                // types 3 and 4 end the field list. Type codes outside 1 to 4 add nothing.
                switch (IValueType)
                {
                    case 1:
                        //String
                        sJsonUpdateString = sbValues.Append("\"" + valuetype[0] + "\":\"" + dicValues[s].ToString() + "\",").ToString();
                        break;
                    case 2:
                        //Numeric
                        sJsonUpdateString = sbValues.Append("\"" + valuetype[0] + "\":" + dicValues[s].ToString() + ",").ToString();
                        break;
                    case 3:
                        //String
                        sJsonUpdateString = sbValues.Append("\"" + valuetype[0] + "\":\"" + dicValues[s].ToString() + "\"").ToString();
                        break;
                    case 4:
                        //Boolean
                        sJsonUpdateString = sbValues.Append("\"" + valuetype[0] + "\":" + dicValues[s].ToString()).ToString();
                        break;
                }
            }
            
            // Wraps the collected fields as one object.
            sJsonUpdateString = "{" + sJsonUpdateString + "}";
            
            if (sUpdateString != "")
            {
                // When a previous chain exists, the new object is appended under key i, e.g. prev
                // + ,"3":{"id":16}.
                sJsonUpdateString = sUpdateString + ",\"" + i.ToString() + "\":" + sJsonUpdateString;
            }

            return sJsonUpdateString;
        }

        /// <summary>
        /// Doubles single quotes so text can sit inside a quoted SQL literal, e.g. O'Neil becomes
        /// O''Neil; null becomes an empty string.
        /// </summary>
        private static string SqlText(string psText)
        {
            return (psText ?? "").Replace("'", "''");
        }
    }
}
