using System.Collections.Generic;
using GDta;
using GWSDTAService;

namespace GWSDTAServiceHS2
{

    /// <summary>
    /// Static helpers that hand out counter values, serialised by one lock per counter key.
    /// </summary>
    internal class Synchronizer
    {

        // ----------------------------------------
        // Counter handling
        // ----------------------------------------

        static readonly Dictionary<string, string> _counterLocks = new Dictionary<string, string>();


        private Synchronizer()
        {
        }


        /// <summary>
        /// Creates a new counter in the database and registers a lock for synchronizing its value.
        /// </summary>
        /// <param name="key"> The name/key of the counter to create. </param>
        /// <param name="db"> The name of the database where the counter shall be created. </param>
        /// <returns> True on success, false otherwise. </returns>
        public static bool CreateCounter(string key, Database db)
        {
            bool result = true;

            // Check if a counter with the given key already exists.
            GCounter counter = db.RetrieveCounter(key);
            if (counter == null)
            {
                // Create a new counter in the database and return its id.
                counter = new GCounter(key, 0);
                result = db.AddNewCounter(counter, true);
            }

            // Register a lock for handling the counter.
            if (!_counterLocks.ContainsKey(key))
            {
                // The key string itself is stored as the lock object, so increments are serialised
                // per key, not globally.
                _counterLocks.Add(key, key);
            }

            return result;
        }


        /// <summary>
        /// Retrieves the next value for the given counter from the database, increments it by one and 
        /// then updates the database with the new value.
        /// This procedure is synchronized by a lock object, which is created and registered when
        /// the counter is created.
        /// </summary>
        /// <param name="key"> The name/key of the counter to retrieve the value for. </param>
        /// <param name="db"> The database where the counter exists. </param>
        /// <returns>  The counter's value after the increment. </returns>
        public static int GetNewCounterValue(string key, Database db)
        {
            // Make sure the counter has been created.
            string lockObj;
            // A counter that was never registered through CreateCounter in this process yields -1,
            // even if it exists in the database.
            if (key == null || !_counterLocks.TryGetValue(key, out lockObj) || lockObj == null)
            {
                return -1;
            }

            // Read, increment and write happen under one lock, so two callers on the same key
            // never get the same value.
            lock (lockObj)
            {
                // Retrieve the counter from the database.
                GCounter counter = db.RetrieveCounter(key);
                // Every failure returns -1; callers must check for it before using the value.
                if (counter == null)
                {
                    return -1;
                }

                // Increment the counter and update the database.
                counter.CValue++;
                if (!db.UpdateCounter(counter, true))
                {
                    return -1;
                }

                // A new counter starts at 0, so the first value handed out is 1.
                return counter.CValue;
            }
        }


        public static string GetSerialNumberCounterKey(GPartner partner)
        {
            // One key per cash desk, for example company "A1" and desk "7" give
            // "HS2-SerialNumber-A1-7".
            return "HS2-SerialNumber-" + partner.CashDeskCompanyCode.Value + "-" + partner.CashDeskCode.Value;
        }

    }
}
