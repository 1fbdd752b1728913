/*
 * Syncs sales documents that are flagged in jaldetoWebshopBelegeService, one row at a time.
 * UpdateOrders calls Belege. For each row with Updated=-1 or Anlage=-1, Belege reads the document
 * type's GGBestellt, GGGeliefert and GGBerechnet flags from KHKVKBelegarten and then calls the
 * state, tracking code, shipped state and serial number updates in a fixed order. For updated rows
 * it also follows the ReferenzBelID chain through GetRefBelID and sets the state from the last
 * follow-up document. A row's flags are reset to 0 only when its final step succeeded. A row whose
 * step failed stays flagged, so the same query selects it again on a later call.
 */
using Meltedor.ShopwareConnector;
using Sagede.Core.Tools;
using Sagede.OfficeLine.Data;
using Sagede.OfficeLine.Data.Devices.Main;
using Sagede.OfficeLine.Engine;
using System;
using System.Data;
using System.Linq;
using System.Text;

namespace Meltedor.ShopwareServiceOrders
{
    public class MeltedorShopwareServiceOrders
    {
        /// <summary>
        /// Set by the constructor. Belege runs its database queries through its poMandant parameter
        /// but passes this field to the step calls; UpdateOrders passes this field as that
        /// parameter, so both refer to the same object.
        /// </summary>
        public Mandant _Mandant;

        /// <summary>
        /// Konstruktor der Meltedor.ShopwareServiceOrders Klasse
        /// </summary>
        /// <param name="poMandant">Mandant</param>
        public MeltedorShopwareServiceOrders(Mandant poMandant)
        {
            _Mandant = poMandant;
        }

        /// <summary>
        /// Hauptmethode des Meltedor.ShopwareServiceOrders.dll Arbeitsprogramm.
        /// Hier werden alle weitere Bestellungen-Methoden aufgerufen.
        /// </summary>
        public bool UpdateOrders()
        {
            // The result of Belege is discarded. UpdateOrders therefore returns true even after
            // Belege has logged an exception and returned false.
            Belege(_Mandant);

            return true;
        }

        /// <summary>
        /// In dieser Methode werden Status, Trackingcode und Seriennummer Aktualisierungen ausgeführt.
        /// Im Falle, dass ein Fehler auftritt wird dieser in die Logdatei gespeichert.
        /// </summary>
        /// <param name="poMandant">Mandant</param>
        private bool Belege(Mandant poMandant)
        {
            string lcCmd = "";
            string lcBelegkennzeichen = "";
            int liBelID = 0;
            int liRefBelID = 0;

            // Document-type flags for the current row. They are reloaded for every row and, for
            // updated rows, read a second time for the last follow-up document.
            bool lbGGBestellt = false;
            bool lbGGGeliefert = false;
            bool lbGGBerechnet = false;

            // Holds the result of the most recent step call. The row is marked as processed at the
            // end only while this is true.
            bool lbReturn = true;

            // Selects only rows of this Mandant that still carry a pending flag. Because the reset
            // below sets both flags to 0, a processed row is not selected again until one of the
            // flags is set back to -1.
            lcCmd = string.Format("SELECT * FROM jaldetoWebshopBelegeService WHERE Mandant={0} AND (Updated=-1 OR Anlage=-1)", poMandant.Id);
            try
            {
                // The reader stays open for the whole loop, and the loop runs further lookups and
                // an UPDATE on the same GenericConnection.
                using (IGenericReader reader = poMandant.MainDevice.GenericConnection.ExecuteReader(lcCmd))
                {
                    while (reader.Read())
                    {
                        liBelID = ConversionHelper.ToInt32(reader.GetInt32("BelID"));
                        // Reads the document's Belegkennzeichen. A null value becomes an empty
                        // string, and apostrophes are doubled so that the value can be placed
                        // inside the quoted SQL literal of the three lookups below.
                        lcBelegkennzeichen = ConversionHelper.ToString(poMandant.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", "KHKVKBelege",string.Format("Mandant={0} AND BelID={1}",poMandant.Id,liBelID)));
                        lcBelegkennzeichen = (lcBelegkennzeichen ?? "").Replace("'", "''");
                        lbGGBestellt = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGBestellt", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));
                        lbGGGeliefert = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGGeliefert", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));
                        lbGGBerechnet = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGBerechnet", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));

                        // The query selects a row with Updated not set only because Anlage=-1, so
                        // this branch handles newly created documents.
                        if (ConversionHelper.ToBoolean(reader.GetBoolean("Updated")) == false)
                        {
                            // The three blocks run in sequence, not as alternatives. For example,
                            // a type with only GGBestellt and GGGeliefert set calls UpdateState
                            // with Bestellt, then UpdateState with Geliefert, then the tracking
                            // code, shipped state and serial number updates, and skips the
                            // Berechnet block.
                            if (lbGGBestellt == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Bestellt);
                                // A failed step ends the work on this row: continue skips the
                                // remaining steps and the reset below, so the row keeps its flags
                                // and is selected again on a later run.
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}",liBelID,ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }

                            // For a delivering document type, the state is set first, then the
                            // tracking code, then the shipped state, then the serial numbers. A
                            // failure at any step stops everything after it.
                            if (lbGGGeliefert == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Geliefert);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cTrackingCode.UpdateTrackingcode(_Mandant, liBelID);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("UpdateTrackingcode success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cState.ShippedState(_Mandant, liBelID);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("ShippedState success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cSeriennummer.UpdateSeriennummer(_Mandant, liBelID);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("UpdateSeriennummer success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }

                            // A billing document type gets its state set and its serial numbers
                            // updated, but no tracking code or shipped state.
                            if (lbGGBerechnet == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Berechnet);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cSeriennummer.UpdateSeriennummer(_Mandant, liBelID);
                                if (!lbReturn) continue;
                                cTracelog.LogInformation(string.Format("UpdateSeriennummer success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                        }
                        else
                        {
                            // Updated documents run the tracking code, shipped state and serial
                            // number steps without a first state update. The case where
                            // GGGeliefert and GGBerechnet are both false runs none of these three.
                            if (lbGGGeliefert == true && lbGGBerechnet == false)
                            {
                                lbReturn = cTrackingCode.UpdateTrackingcode(_Mandant, liBelID);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("UpdateTrackingcode success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cState.ShippedState(_Mandant, liBelID);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("ShippedState success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cSeriennummer.UpdateSeriennummer(_Mandant, liBelID);	
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("UpdateSeriennummer success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGGeliefert == false && lbGGBerechnet == true)
                            {
                                // A billing-only type updates only the serial numbers.
                                lbReturn = cSeriennummer.UpdateSeriennummer(_Mandant, liBelID);	
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("UpdateSeriennummer success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGGeliefert == true && lbGGBerechnet == true)
                            {
                                lbReturn = cTrackingCode.UpdateTrackingcode(_Mandant, liBelID);	
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("UpdateTrackingcode success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cState.ShippedState(_Mandant, liBelID);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("ShippedState success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));

                                lbReturn = cSeriennummer.UpdateSeriennummer(_Mandant, liBelID);	
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("UpdateSeriennummer success | BelID: {0} | OrderNo: {1}", liBelID, ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }                           
                            // Looks for a document that names this row's BelID as its
                            // ReferenzBelID. A result of 0 means no follow-up document was found,
                            // and liBelID keeps the row's own BelID.
                            liRefBelID = ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("BelID", "KHKVKBelege", string.Format("Mandant={0} AND ReferenzBelID={1}", poMandant.Id, ConversionHelper.ToInt32(reader.GetInt32("BelID")))));
                            if (liRefBelID != 0)
                            {
                                // The walk continues from the first follow-up document to the last
                                // one in the chain, so the state below is taken from the most
                                // advanced document.
                                liBelID = GetRefBelID(poMandant, liRefBelID);
                            }
                            // Reloads the type flags, this time for the document that was resolved
                            // above, which may differ from the row's document.
                            lcBelegkennzeichen = ConversionHelper.ToString(poMandant.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", "KHKVKBelege", string.Format("Mandant={0} AND BelID={1}", poMandant.Id, liBelID)));
                            lcBelegkennzeichen = (lcBelegkennzeichen ?? "").Replace("'", "''");
                            lbGGBestellt = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGBestellt", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));
                            lbGGGeliefert = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGGeliefert", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));
                            lbGGBerechnet = ConversionHelper.ToBoolean(poMandant.MainDevice.GenericConnection.Lookup.GetBoolean("GGBerechnet", "KHKVKBelegarten", "Kennzeichen='" + lcBelegkennzeichen + "'"));

                            // The highest flag that is set decides the effect: Berechnet wins over
                            // Geliefert, and Geliefert wins over Bestellt. For example, GGBestellt
                            // and GGGeliefert set gives Geliefert, and any combination that
                            // includes GGBerechnet gives Berechnet. With no flag set, no state
                            // update runs.
                            if (lbGGBestellt == true && lbGGGeliefert == false && lbGGBerechnet == false)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Bestellt);
                                if (!lbReturn) continue;							
                                // The state was set on the resolved document, but the log line
                                // names the row's original BelID.
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == false && lbGGGeliefert == true && lbGGBerechnet == false)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Geliefert);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == false && lbGGGeliefert == false && lbGGBerechnet == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Berechnet);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == true && lbGGGeliefert == true && lbGGBerechnet == false)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Geliefert);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == true && lbGGGeliefert == false && lbGGBerechnet == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Berechnet);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == false && lbGGGeliefert == true && lbGGBerechnet == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Berechnet);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                            else if (lbGGBestellt == true && lbGGGeliefert == true && lbGGBerechnet == true)
                            {
                                lbReturn = cState.UpdateState(_Mandant, liBelID, (int)BelegWirkung.Berechnet);
                                if (!lbReturn) continue;							
                                cTracelog.LogInformation(string.Format("State success | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                            }
                        }

                        // Reached only when no step called continue. The row is then marked as
                        // done.
                        if (lbReturn == true)
                        {
                            // The reset uses the row's own BelID from the reader, not liBelID,
                            // which may have been replaced by a follow-up document's ID.
                            lcCmd = string.Format("UPDATE jaldetoWebshopBelegeService SET Anlage=0,Updated=0 WHERE Mandant={0} AND BelID={1}", poMandant.Id, ConversionHelper.ToInt32(reader.GetInt32("BelID")));
                            poMandant.MainDevice.GenericConnection.ExecuteNonQuery(lcCmd);
                            cTracelog.LogInformation(string.Format("Bestellung wurde erfolgreich aktualisiert! | BelID: {0} | OrderNo: {1}", ConversionHelper.ToInt32(reader.GetInt32("BelID")), ConversionHelper.ToInt32(reader.GetInt32("OrderNo"))));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception ends the whole loop. Rows reset before it stay reset, and the rest
                // keep their flags for the next call.
                cTracelog.LogError(ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Hier wird für einen übergebenen Belegschlüssel der letzte Folgebeleg ermittelt 
        /// und dessen Belegschlüssel zurückgegeben
        /// </summary>
        /// <param name="poMandant">Mandant</param>
        /// <param name="piBelID">Belegschlüssel</param>
        private int GetRefBelID(Mandant poMandant, int piBelID)
        {
            int liBelID = 0;

            // Finds a document whose ReferenzBelID is piBelID. A value of 0 is treated as "no
            // follow-up".
            liBelID = ConversionHelper.ToInt32(poMandant.MainDevice.GenericConnection.Lookup.GetInt32("BelID", "KHKVKBelege", string.Format("Mandant={0} AND ReferenzBelID={1}", poMandant.Id, piBelID)));
            if (liBelID != 0)
            {
                // Recurses along the chain. For example, if 101 refers to 100, 102 refers to 101,
                // and nothing refers to 102, a call with 100 returns 102.
                return GetRefBelID(poMandant, liBelID);
            }
            else
            {
                // The end of the chain is reached, so the last document found is returned. A
                // document with no follow-up returns its own ID.
                return piBelID;
            }
        }
    }
}
