/*
 * Copies licence rows between servers. The Save methods write lists of received rows with
 * parameterized REPLACE or DELETE statements through SQL2, and GetLicenses reads the four sync
 * tables back into one SyncResponse, either by time stamp or by licence key. Every write goes
 * through Save, which counts attempts in count and affected rows in the caller's counter. Because
 * both counters are passed by ref, a caller can pass the same variables across several Save calls
 * to sum them. Read runs four queries that share one value, bound as @p0.
 */
using System;
using System.Collections.Generic;
using HelpersObnorelPublic;
using AutoprovLibs.v2.Structures.DB;
using SyncResponse = AutoprovLibs.v2.Structures.Sync.SyncResponse;

namespace HelpersAutoprov
{
    public partial class Queries
    {
        /// <summary>
        /// These two are public so other code can name them; the tests name the params and deletes
        /// tables by literal strings.
        /// </summary>
        public const string dbTableCodes = "ninja_keys_license_codes";
        public const string dbTablePhoneIds = "ninja_keys_license_codes_phoneids";
        private const string dbTableParams = "ninja_keys_license_codes_params";
        /// <summary>
        /// A log of removed phone ids that is only read here; DeletePhoneIDs removes rows from
        /// dbTablePhoneIds, not from this table.
        /// </summary>
        private const string dbTableDeletes = "sync_phoneids_deletes";

        public class Sync
        {
            // Each row is inserted, or replaces the row with its key.
            public static void SaveLicenseCodes(bool isInternal, List<ninja_keys_license_codes> items, ref int count, int dbConnectionIndex, ref int added)
            {
                // REPLACE reports one affected row for a new row and two when it replaces an
                // existing one, so added grows in both cases: it counts rows written, not only new
                // ones.
                foreach (var x in items)
                    Save(ref count, ref added, dbConnectionIndex, "REPLACE INTO " + dbTableCodes + " (GUID, LicenseKey, SchemeGUID, RoboTimeStamp) VALUES (@p0, @p1, @p2, @p3)", x.GUID, x.LicenseKey, x.SchemeGUID, x.RoboTimeStamp);
            }

            public static void SaveLicenseCodesParams(List<ninja_keys_license_codes_params> items, ref int count, int dbConnectionIndex, ref int added)
            {
                foreach (var x in items)
                    Save(ref count, ref added, dbConnectionIndex, "REPLACE INTO " + dbTableParams + " (LicenseCodeGUID, RoboTimeStamp) VALUES (@p0, @p1)", x.LicenseCodeGUID, x.RoboTimeStamp);
            }

            public static void SaveLicenseCodesPhoneIDs(List<ninja_keys_license_codes_phoneids> items, ref int count, int dbConnectionIndex, ref int added)
            {
                foreach (var x in items)
                    Save(ref count, ref added, dbConnectionIndex, "REPLACE INTO " + dbTablePhoneIds + " (LicenseKey, PhoneId, RoboTimeStamp) VALUES (@p0, @p1, @p2)", x.LicenseKey, x.PhoneId, x.RoboTimeStamp);
            }

            public static void DeletePhoneIDs(List<sync_phoneids_deletes> items, ref int count, ref int deleted)
            {
                // Always runs on connection index 0, while the Save methods take the index from
                // the caller. deleted grows only when a row with that LicenseKey and PhoneId pair
                // existed; count grows for every item.
                foreach (var x in items)
                    Save(ref count, ref deleted, 0, "DELETE FROM " + dbTablePhoneIds + " WHERE LicenseKey = @p0 AND PhoneId = @p1", x.LicenseKey, x.PhoneId);
            }

            private static void Save(ref int count, ref int changed, int dbConnectionIndex, string sql, params object[] values)
            {
                // count is raised before the statement runs, so an item whose statement throws is
                // still counted; changed is raised only when at least one row was affected.
                count++;
                if (SQL2.Execute(dbConnectionIndex, sql, values) > 0)
                    changed++;
            }

            // The rows of all four tables changed at or after since.
            public static SyncResponse GetLicenses(DateTime since)
            {
                // The same filter serves all four tables because each has RoboTimeStamp. The bound
                // is inclusive, so passing T1 returns rows stamped exactly T1.
                return Read("RoboTimeStamp >= @p0", "RoboTimeStamp >= @p0", since);
            }

            // The rows of one licence key.
            public static SyncResponse GetLicenses(string licenseKey)
            {
                // The params table has no LicenseKey column, so its rows are found through the
                // GUIDs of the codes that carry that key; all four queries bind licenseKey as @p0.
                return Read("LicenseKey = @p0", "LicenseCodeGUID IN (SELECT GUID FROM " + dbTableCodes + " WHERE LicenseKey = @p0)", licenseKey);
            }

            private static SyncResponse Read(string where, string paramsWhere, object value)
            {
                var response = new SyncResponse();
                // The column order in each SELECT must match the ordinals its mapper reads; here
                // GetString(1) is LicenseKey.
                response.LicenseCodes = SQL2.Query("SELECT GUID, LicenseKey, SchemeGUID, RoboTimeStamp FROM " + dbTableCodes + " WHERE " + where,
                    r => new ninja_keys_license_codes { GUID = r.GetString(0), LicenseKey = r.GetString(1), SchemeGUID = r.GetString(2), RoboTimeStamp = r.GetDateTime(3) }, value);
                response.LicenseCodesParams = SQL2.Query("SELECT LicenseCodeGUID, RoboTimeStamp FROM " + dbTableParams + " WHERE " + paramsWhere,
                    r => new ninja_keys_license_codes_params { LicenseCodeGUID = r.GetString(0), RoboTimeStamp = r.GetDateTime(1) }, value);
                response.LicenseCodesPhoneIDs = SQL2.Query("SELECT LicenseKey, PhoneId, RoboTimeStamp FROM " + dbTablePhoneIds + " WHERE " + where,
                    r => new ninja_keys_license_codes_phoneids { LicenseKey = r.GetString(0), PhoneId = r.GetString(1), RoboTimeStamp = r.GetDateTime(2) }, value);
                response.PhoneIdsDeletes = SQL2.Query("SELECT LicenseKey, PhoneId, RoboTimeStamp FROM " + dbTableDeletes + " WHERE " + where,
                    r => new sync_phoneids_deletes { LicenseKey = r.GetString(0), PhoneId = r.GetString(1), RoboTimeStamp = r.GetDateTime(2) }, value);
                return response;
            }
        }
    }
}
