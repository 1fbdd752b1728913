/*
 * Pushes order status and per-position shipped flags from sales documents to the shop. UpdateState
 * chooses a state from the document: a cancel flag wins, ordered and invoiced documents map a
 * fixed code through GetState, and deliveries go to GGGeliefert. GGGeliefert compares the delivery
 * with its reference document to choose a partial or complete state. ShippedState builds a JSON
 * details payload with GetUpdateString, one shipped flag per order detail, and sends it with
 * SetPosShipped depending on property 71360. GetState turns a code value into a state by finding
 * which of the properties 73010 to 73016 holds it. StateOhne serves throughout as "nothing found",
 * and no update is sent for it.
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
    static class cState
    {
        /// <summary>
        /// Der Status des Auftrages wird im Shop aktualisiert.
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="piBelID">ID des Beleges</param>
        /// <param name="piBelegwirkung">Belegwirkung des Belegs</param>
        public static bool UpdateState(Mandant poMandant, int piBelID, int piBelegwirkung)
        {
            ShopwareConnector.ShopwareConnector oConn;
            int iOrderNo = 0;
            // Starts as StateOhne, the value that every later check treats as "send nothing".
            int iState = Convert.ToInt16(State.StateOhne);
            
            try
            {
                //Shopconnector initialisieren
                oConn = new ShopwareConnector.ShopwareConnector();
                // Must run before the first connector call so the connector uses this client's
                // shop settings.
                oConn.InitMandantNET(poMandant, true);

                //Bestellungsnummer holen
                iOrderNo = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("USER_jaldetoWebshopBestellID", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));
                // A document without a shop order number (0 or missing) is left alone, and the
                // method still returns true.
                if (iOrderNo > 0)
                {
                    //prüfen ob der Auftrag storniert ist
                    if (Core.Tools.ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("USER_jaldetoWebshopStatusStorno", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}",
                        poMandant.Id, piBelID))))
                    {
                        // Cancellation is checked first and overrides the document effect: a
                        // flagged document always sends StateStorniert, whatever piBelegwirkung
                        // is.
                        oConn.UpdateOrderByOrderNumber(iOrderNo, Convert.ToInt16(State.StateStorniert), true);
                    }
                    else
                    {
                        //Orderstate aus der Konfiguration holen
                        switch (piBelegwirkung)
                        {
                            //Wenn eine Kundenbestellung gespeichert wird, den entsprechenden Status aus der Konfiguration laden   
                            case (int)BelegWirkung.Bestellt:
                                // Code "2" is looked up among the configured state properties;
                                // StateOhne means no property holds it, and no update is sent.
                                iState = GetState(poMandant, "2");
                                if (!iState.Equals(Convert.ToInt16(State.StateOhne)))
                                {
                                    oConn.UpdateOrderByOrderNumber(iOrderNo, iState, true);
                                }

                                break;

                            //prüft den Lieferstatus des Auftrages
                            case (int)BelegWirkung.Geliefert:
                                // Delivery documents need the comparison with their reference
                                // order, so the connector is passed on. GGGeliefert catches and
                                // logs its own errors, so this method returns true even when that
                                // step fails.
                                GGGeliefert(poMandant, piBelID, oConn);
                                break;

                            //unvollständig geliefert
                            case (int)BelegWirkung.Berechnet:
                                // Invoiced documents use code "4" in the same way as ordered
                                // documents use code "2".
                                iState = GetState(poMandant, "4");
                                if (!iState.Equals(Convert.ToInt16(State.StateOhne)))
                                {
                                    oConn.UpdateOrderByOrderNumber(iOrderNo, iState, true);
                                }

                                // Any other document effect matches no case and sends nothing.
                                break;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Exceptions from the lookups, the connector setup or the update calls end here
                // and make the method return false.
                cTracelog.LogError(string.Format("State | BelID= {0} | OrderNo: {1} | Error: {2}", piBelID, iOrderNo, exc.Message));
                return false;
            }

            // Reached only without an exception, including when nothing was sent.
            oConn = null;
            return true;
        }

        /// <summary>
        /// Liest den State anhand eines Tabellenwertes aus.
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="psWert">Auswertungswert</param>
        private static int GetState(Mandant poMandant, string psWert)
        {
            // Searches the client's global settings (Jahr=0) among properties 73010 to 73016 for
            // one whose value equals psWert. Because of the descending sort, the highest property
            // number wins when several share the value: 73011 and 73014 both set to "2" yield
            // 73014.
            string sQuery = string.Format("SELECT Wert, Eigenschaft FROM KHKMandanten WHERE Mandant={0} AND Jahr=0 AND Eigenschaft >= 73010 AND Eigenschaft <= 73016 AND Wert ='{1}' ORDER BY Eigenschaft DESC", poMandant.Id, SqlText(psWert));
            // Stays StateOhne when no property holds the value.
            int iState = Convert.ToInt16(State.StateOhne);
            using(IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(sQuery))
            {
                // Only the first row is read, which is the highest matching property number.
                if (reader.Read())
                {
                    string sProperty = Core.Tools.ConversionHelper.ToString(reader.GetValue("Eigenschaft"));
                    // Each property number in the range maps to one fixed shop state; anything
                    // else keeps StateOhne.
                    switch (sProperty)
                    {
                        case "73010":
                            iState = Convert.ToInt16(State.StateInBearbeitung);
                            break;
                        case "73011":
                            iState = Convert.ToInt16(State.StateKomplettAbgeschlossen);
                            break;
                        case "73012":
                            iState = Convert.ToInt16(State.StateTeilweiseAbgeschlossen);
                            break;
                        case "73013":
                            iState = Convert.ToInt16(State.StateStorniert);
                            break;
                        case "73014":
                            iState = Convert.ToInt16(State.StateLieferBereit);
                            break;
                        case "73015":
                            iState = Convert.ToInt16(State.StateTeilweiseAusgeliefert);
                            break;
                        case "73016":
                            iState = Convert.ToInt16(State.StateKomplettAusgeliefert);
                            break;
                        default:
                            iState = Convert.ToInt16(State.StateOhne);
                            break;
                    }
                }
                // Returned inside the using block, so the reader is disposed on every path.
                return iState;
            }
        }

        /// <summary>
        /// Prüft ob die Bestellung Komplett Ausgeliefert wurde
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="piBelID">ID des Beleges</param>
        /// <param name="poConn">Conn Objekt des aktuellen Shops</param>
        private static void GGGeliefert(Mandant poMandant, int piBelID, ShopwareConnector.ShopwareConnector poConn)
        {
            int iState = Convert.ToInt16(State.StateOhne);
            int iOrderNo = 0;
            // OrderID is only used in the error log of this method.
            int iOrderID = 0;
            Beleg oRefBeleg;
            Beleg oBeleg;
            // Totals over article positions only: quantity and count ordered on the reference
            // document against quantity and count on this delivery.
            decimal dcMenge = 0;
            decimal dcMengeGeliefert = 0;
            int iPosBestellt = 0;
            int iPosGeliefert = 0;
            // Set once a partial delivery has been reported, so the complete-delivery branch below
            // is skipped.
            bool bIgnoreBestStatus = false;
            
            try
            {
                //Bestellungsnummer holen
                iOrderNo = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("USER_jaldetoWebshopBestellID", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));
                //OrderID holen
                iOrderID = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("OrderID", "jaldetoWebshopBelege", string.Format("Mandant={0} AND ID={1}", poMandant.Id, iOrderNo)));

                //Beleg anlegen
                oBeleg = new Beleg(poMandant, Erfassungsart.NormaleVerkaufsabrechnung);
                // The delivery document's HandleReferenzbeleg points at the document it was
                // created from; 0 means there is none, and the comparison is skipped.
                oBeleg.Load(piBelID);

                //Referenzbeleg holen
                if (oBeleg.HandleReferenzbeleg != 0)
                {
                    //referenzbeleg anlegen
                    oRefBeleg = new Beleg(poMandant, Erfassungsart.NormaleVerkaufsabrechnung);
                    oRefBeleg.Load(oBeleg.HandleReferenzbeleg);

                    foreach (BelegPosition oPos in oRefBeleg.Positionen)
                    {
                        // Positions that are not articles, such as text lines, are ignored in both
                        // counts.
                        if (oPos.Positionstyp == Positionstyp.Artikelposition)
                        {
                            dcMenge = dcMenge + oPos.Menge;
                            iPosBestellt = iPosBestellt + 1;
                        }
                    }

                    foreach (BelegPosition oPos in oBeleg.Positionen)
                    {
                        if (oPos.Positionstyp == Positionstyp.Artikelposition)
                        {
                            dcMengeGeliefert = dcMengeGeliefert + oPos.Menge;
                            iPosGeliefert = iPosGeliefert + 1;
                        }
                    }

                    //wenn Aritkelposition bzw Menge ungleich ist dan wurde der Auftrag nicht komplett geliefert
                    if (iPosBestellt > iPosGeliefert || dcMenge > dcMengeGeliefert)
                    {
                        // Code "6" selects the partial-delivery state. Example: reference with 2
                        // positions and 5 units, delivery with 2 positions and 3 units gives 5 >
                        // 3, so this branch runs. Delivering more than ordered never counts as
                        // partial, because only "greater than" is tested.
                        iState = GetState(poMandant, "6");

                        if (!iState.Equals(Convert.ToInt16(State.StateOhne)))
                        {
                            poConn.UpdateOrderByOrderNumber(iOrderNo, iState, true);
                        }

                        // Set even when code "6" maps to no state, so a partial delivery never
                        // falls through to the complete states.
                        bIgnoreBestStatus = true;
                    }
                }

                //prüft ob bIgnoreBestStatus = True ist
                if (bIgnoreBestStatus)
                { 
                }
                else
                {
                    //Teilweise Ausgeliefert
                    iState = GetState(poMandant, "3");
                
                    // Reached without a reference document or when this delivery matches the
                    // reference in count and quantity. If code "3" maps to any state,
                    // StateKomplettAusgeliefert is sent, not the mapped state. Otherwise the
                    // document's Kennzeichen is tried as a code.
                    if (iState.Equals(Convert.ToInt16(State.StateOhne)))
                    {
                        //Auslesen von Kennzeichen und prüfen wie dieser aufgebaut ist
                        iState = GetState(poMandant, oBeleg.Kennzeichen);

                        // A Kennzeichen that matches none of the state properties sends nothing.
                        if (!iState.Equals(Convert.ToInt16(State.StateOhne)))
                        {
                            poConn.UpdateOrderByOrderNumber(iOrderNo, iState, true);
                        }
                    }
                    else
                    {
                        poConn.UpdateOrderByOrderNumber(iOrderNo, Convert.ToInt16(State.StateKomplettAusgeliefert), true);
                    }
                }

                oRefBeleg = null;
                oBeleg = null;
            }
            catch (Exception exc)
            {
                // Errors are only logged here; the caller is not told and still reports success.
                cTracelog.LogError(string.Format("State GGGeliefert | BelID= {0} | OrderNo: {1} | OrderID: {2} | Error: {3}", piBelID, iOrderNo, iOrderID, exc.Message));
            }
        }

        /// <summary>
        /// Prüft den Updatestring für die Shipped States
        /// </summary>
        /// <param name="sUpdateString">String für den Upadte erstellt wird</param>
        /// <param name="iID">ID string</param>
        /// <param name="bIsShipped">Boolean String</param>
        /// <param name="i">PosID des Detail Strings</param>
        /// <param name="iMode">1=Detailsliste --- 2= Positioninsliste</param>
        private static string GetUpdateString(string sUpdateString, int iID, bool bIsShipped, int i, int iMode)
        {
            // Builds one shipped-flag object for a detail position and optionally appends it to an
            // existing chain. Example: GetUpdateString("", 57, true, 0, 1) gives
            // {"id":57,"shipped":1}. Passing that result with 58, false and i=1 appends
            // ,"1":{"id":58,"shipped":0}.
            string sJsonUpdateString = "";
            Dictionary<string, string> dicValues = new Dictionary<string, string>();
            StringBuilder sbValues = new StringBuilder();
            // The flag is written as a bare 0 or 1 number, not as true or false.
            int iShipped = 0;

            if (bIsShipped)
            {
                iShipped = 1;
            }
            else
            {
                iShipped = 0;
            }

            // Mode 1 writes the id followed by a comma, then the shipped flag; every other mode
            // writes only {"id":...}.
            if (iMode == 1)
            {
                dicValues.Add("id:2", Core.Tools.ConversionHelper.ToString(iID));
                dicValues.Add("shipped:4", Core.Tools.ConversionHelper.ToString(iShipped));
            }
            else
            {
                dicValues.Add("id:4", Core.Tools.ConversionHelper.ToString(iID));
            }

            foreach (string s in dicValues.Keys)
            {
                // The part after ':' is the type code that chooses the formatting in the switch.
                string[] valuetype = s.Split(new char[] { char.Parse(":") });
                int IValueType = Convert.ToInt16(valuetype[1]);

                // Types 1 and 2 end with a comma because another field follows; types 3 and 4 end
                // the list. Unknown codes add nothing.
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

            sJsonUpdateString = "{" + sJsonUpdateString + "}";

            if (sUpdateString != "")
            {
                // When a chain already exists, the new object is appended under key i; with an
                // empty chain, the bare object is returned, and i is ignored.
                sJsonUpdateString = sUpdateString + ",\"" + i.ToString() + "\":" + sJsonUpdateString;
            }

            return sJsonUpdateString;
        }

        /// <summary>
        /// Wenn der Lieferstatus erreicht wurde wird der Shippedstate gesetzt
        /// </summary>
        /// <param name="poMandant">aktueller Mandant</param>
        /// <param name="piBelID">ID des Beleges</param>
        public static bool ShippedState(Mandant poMandant, int piBelID)
        {
            // Sends per-position shipped flags to the shop. For a partial delivery against a
            // reference document, flags come from the reference positions. Otherwise they come
            // from the transaction balances of this document's positions. Property 71360 decides
            // whether anything is sent: only the value -1 leads to a SetPosShipped call.
            int iPosID = 0;
            string sUpdateString = "";
            string sJsonUpdateString = "";
            string sIDS = "";
            Beleg oRefBeleg;
            Beleg oBeleg;
            int iState = Convert.ToInt16(State.StateOhne);
            int iOrderNo = 0;
            int iOrderID = 0;
            // Number of positions handled so far. It serves as the key index for the next entry
            // and as the next free slot in IArray.
            int iCount = 0;
            bool bIsShipped = false;
            decimal dcMenge = 0;
            decimal dcMengeGeliefert = 0;
            int iPosBestellt = 0;
            int iPosGeliefert = 0;
            // Collects the DetailIDs already written, so the order's remaining detail rows can be
            // found with NOT IN.
            int[] IArray = new int[1];
            // Marks that the partial-delivery branch ran, which skips the per-position pass
            // afterwards.
            bool bTeilgeliefert = false;

            try
            {
                //Shopconnector initialisieren
                ShopwareConnector.ShopwareConnector oConn = new ShopwareConnector.ShopwareConnector();
                oConn.InitMandantNET(poMandant, true);

                //Bestellungsnummer holen
                iOrderNo = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("USER_jaldetoWebshopBestellID", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, piBelID)));
                //OrderID holen
                iOrderID = Core.Tools.ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("OrderID", "jaldetoWebshopBelege", string.Format("Mandant={0} AND ID={1}", poMandant.Id, iOrderNo)));

                //Beleg anlegen
                oBeleg = new Beleg(poMandant, Erfassungsart.NormaleVerkaufsabrechnung);
                // The document's HandleReferenzbeleg decides between the reference comparison and
                // the per-position pass.
                oBeleg.Load(piBelID);

                //Referenzbeleg holen
                if (oBeleg.HandleReferenzbeleg != 0)
                {
                    //referenzbeleg anlegen
                    oRefBeleg = new Beleg(poMandant, Erfassungsart.NormaleVerkaufsabrechnung);
                    oRefBeleg.Load(oBeleg.HandleReferenzbeleg);

                    // Same totals as in GGGeliefert: article quantity and count on the reference
                    // against this document.
                    foreach (BelegPosition oPos in oRefBeleg.Positionen)
                    {
                        if (oPos.Positionstyp == Positionstyp.Artikelposition)
                        {
                            dcMenge = dcMenge + oPos.Menge;
                            iPosBestellt = iPosBestellt + 1;
                        }
                    }

                    foreach (BelegPosition oPos in oBeleg.Positionen)
                    {
                        if (oPos.Positionstyp == Positionstyp.Artikelposition)
                        {
                            dcMengeGeliefert = dcMengeGeliefert + oPos.Menge;
                            iPosGeliefert = iPosGeliefert + 1;
                        }
                    }

                    //wenn Aritkelposition bzw Menge ungleich ist dan wurde der Auftrag nicht komplett geliefert
                    if (iPosBestellt > iPosGeliefert || dcMenge > dcMengeGeliefert)
                    {
                        //GGGeliefert wird der Global Eigenschaft gesetzt wird der gesamte Beleg so gesetzt, Auftrag wurde vollständig geliefert
                        if (Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71360)).Equals(-1))
                        {
                            // With property 71360 at -1, every reference position, of any type,
                            // gets an entry. Its shipped flag is true when
                            // GleichgewichtsstatistikGeliefert has reached
                            // GleichgewichtsstatistikBestellt.
                            foreach (BelegPosition oPos in oRefBeleg.Positionen)
                            {
                                if (oPos.GleichgewichtsstatistikGeliefert >= oPos.GleichgewichtsstatistikBestellt)
                                {
                                    // The detail row is found by order number, article number and
                                    // variant handle of the reference position.
                                    iPosID = poMandant.MainDevice.GenericConnection.Lookup.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", string.Format("Mandant={0} AND ID={1} AND Bestellnummer='{2}' AND AuspraegungID={3}", poMandant.Id, iOrderNo, SqlText(oPos.Artikelnummer), oPos.AuspraegungsHandle));
                                    // The first entry is a bare object; each later one is appended
                                    // with its iCount as key.
                                    sUpdateString = GetUpdateString(sUpdateString, iPosID, true, iCount, 1);
                                }
                                else
                                {
                                    iPosID = poMandant.MainDevice.GenericConnection.Lookup.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", string.Format("Mandant={0} AND ID={1} AND Bestellnummer='{2}' AND AuspraegungID={3}", poMandant.Id, iOrderNo, SqlText(oPos.Artikelnummer), oPos.AuspraegungsHandle));
                                    sUpdateString = GetUpdateString(sUpdateString, iPosID, false, iCount, 1);
                                }
                                // Grows IArray by one, so after n positions it holds n DetailIDs
                                // and iCount is n.
                                Array.Resize(ref IArray, iCount + 1);
                                IArray[iCount] = iPosID;
                                iCount = iCount + 1;
                            }

                            // Skips the lookup of remaining rows when the first DetailID is 0.
                            if (IArray[0] > 0)
                            {
                                // Joins all iCount DetailIDs into a comma list for the NOT IN
                                // filter.
                                for (int i = 0; i < iCount; i++)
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

                                int iC = 0;
                                // Detail rows of the order that no reference position matched get
                                // id-only entries.
                                string sQuery = string.Format("SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID={0} AND DetailID NOT IN({1})", iOrderNo, sIDS);
                                using (IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(sQuery))
                                {
                                    while (reader.Read())
                                    {
                                        iC = iC + 1;
                                        // Builds a bare object with an empty chain; the key is
                                        // added on the next line.
                                        sJsonUpdateString = GetUpdateString("", Core.Tools.ConversionHelper.ToInt32(reader.GetValue("DetailID")), false, iCount, 2);
                                        if (sJsonUpdateString != "")
                                        {
                                            // Keys continue after iCount: iC starts at 1 for the
                                            // first extra row, so iCount 3 and two extra rows give
                                            // keys "4" and "5".
                                            sUpdateString = sUpdateString + ",\"" + (iCount + iC).ToString() + "\":" + sJsonUpdateString;
                                        }
                                    }
                                }
                            }

                            // Wraps the chain in the details/detail structure and sends it against
                            // the shop OrderID.
                            oConn.SetPosShipped("{\"details\":{\"detail\":" + sUpdateString + "}}", iOrderID, true);
                        }

                        // Set for every partial delivery, even when 71360 is not -1 and nothing
                        // was sent.
                        bTeilgeliefert = true;
                    }
                }

                // Runs without a reference document or when this delivery is complete against it,
                // and starts a fresh collection.
                if (!bTeilgeliefert)
                {
                    IArray = new int[1];
                    sUpdateString = "";
                    iCount = 0;
                    foreach (BelegPosition oPos in oBeleg.Positionen)
                    {
                        // Reads the ordered, delivered and invoiced balances of the transaction
                        // position behind this document position.
                        string sQuery = string.Format("SELECT GGBestellt, GGGeliefert, GGBerechnet FROM KHKVKVorgaengePositionen WHERE Mandant ={0} AND VorPosID ={1}", poMandant.Id, oPos.VorgangspositionsHandle);

                        iPosID = poMandant.MainDevice.GenericConnection.Lookup.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", string.Format("Mandant={0} AND ID={1} AND Bestellnummer='{2}' AND AuspraegungID={3}", poMandant.Id, iOrderNo, SqlText(oPos.Artikelnummer), oPos.AuspraegungsHandle));

                        using (IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(sQuery))
                        {
                            // When no transaction row exists, no entry is written and IArray is
                            // not grown for this position.
                            if (reader.Read())
                            {
                                // GGBestellt above GGGeliefert means the position is still open.
                                if (Core.Tools.ConversionHelper.ToDecimal(reader.GetDecimal("GGBestellt")) > Core.Tools.ConversionHelper.ToDecimal(reader.GetDecimal("GGGeliefert")))
                                {
                                    bIsShipped = true;

                                    // With 71360 at 0, the loop ends at the first open position.
                                    if (Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71360)).Equals(0))
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        // With any other setting, an open position is flagged as
                                        // not shipped.
                                        sUpdateString = GetUpdateString(sUpdateString, iPosID, false, iCount, 1);
                                    }
                                }
                                else
                                {
                                    // A fully delivered position gets shipped true only with 71360
                                    // at -1.
                                    if (Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71360)).Equals(-1))
                                    {
                                        sUpdateString = GetUpdateString(sUpdateString, iPosID, true, iCount, 1);
                                    }
                                }

                                Array.Resize(ref IArray, iCount + 1);
                                IArray[iCount] = iPosID;
                            }
                            // Advances for every document position, so entry keys follow the
                            // position order within the document.
                            iCount = iCount + 1;
                        }
                    }
                    // Nothing is sent unless 71360 is -1; entries built under other settings are
                    // discarded.
                    if (Core.Tools.ConversionHelper.ToInt32(poMandant.PropertyManager.GetValue(71360)).Equals(-1))
                    {
                        if (IArray[0] > 0)
                        {
                            for (int i = 0; i < iCount; i++)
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

                            int iC = 0;
                            // As in the partial branch, the order's detail rows that no position
                            // matched are appended as id-only entries.
                            string sQuery = string.Format("SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID={0} AND DetailID NOT IN({1})", iOrderNo, sIDS);
                            using (IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(sQuery))
                            {
                                while (reader.Read())
                                {
                                    iC = iC + 1;
                                    sJsonUpdateString = GetUpdateString("", Core.Tools.ConversionHelper.ToInt32(reader.GetValue("DetailID")), false, iCount, 2);
                                    if (sJsonUpdateString != "")
                                    {
                                        sUpdateString = sUpdateString + ",\"" + (iCount + iC).ToString() + "\":" + sJsonUpdateString;
                                    }
                                }
                            }
                        }
                        // Sends the wrapped chain for the shop OrderID read at the start.
                        oConn.SetPosShipped("{\"details\":{\"detail\":" + sUpdateString + "}}", iOrderID, true);
                    }
                }

                oRefBeleg = null;
                oBeleg = null;
            }
            catch (Exception exc)
            {
                // Exceptions from any step, including the connector setup, are logged with the
                // document, order number and OrderID, and give false.
                cTracelog.LogError(string.Format("ShippedState | BelID= {0} | OrderNo: {1} | OrderID: {2} | Error: {3}", piBelID, iOrderNo, iOrderID, exc.Message));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Doubles single quotes for use inside quoted SQL literals; null becomes an empty string.
        /// </summary>
        private static string SqlText(string psText)
        {
            return (psText ?? "").Replace("'", "''");
        }
    }
}
