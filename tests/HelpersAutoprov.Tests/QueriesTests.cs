/*
 * Integration tests for Queries.Sync and Queries.Licensing against the live tables. xUnit builds a
 * new instance for each test, so the constructor reloads the connection strings and empties all
 * four tables before every test. SaveCode and SavePhoneId together put rows into all four tables,
 * so each test can check every list of a SyncResponse.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AutoprovLibs.v2.Structures.DB;
using HelpersObnorelPublic;
using Xunit;

namespace HelpersAutoprov.Tests
{
    // Runs on the MariaDB database that config.ini names; each test starts from empty tables.
    public class QueriesTests
    {
        /// <summary>
        /// T1 is one hour after T0, so a read since T1 separates rows written at the two times.
        /// </summary>
        static readonly DateTime T0 = new DateTime(2026, 1, 1, 10, 0, 0), T1 = T0.AddHours(1);

        public QueriesTests()
        {
            Application.SetDbConnectionsII(false);
            // Two of the tables are named by literal strings because their constants in Queries
            // are private.
            foreach (var table in new[] { Queries.dbTableCodes, Queries.dbTablePhoneIds, "ninja_keys_license_codes_params", "sync_phoneids_deletes" })
                SQL2.Execute(0, "DELETE FROM " + table);
        }

        static void SaveCode(string guid, string key, string scheme, DateTime time)
        {
            int count = 0, added = 0;
            // Also writes a params row for the same GUID, so every saved code has a row in both
            // code tables.
            Queries.Sync.SaveLicenseCodes(false, new List<ninja_keys_license_codes> { new ninja_keys_license_codes { GUID = guid, LicenseKey = key, SchemeGUID = scheme, RoboTimeStamp = time } }, ref count, 0, ref added);
            Queries.Sync.SaveLicenseCodesParams(new List<ninja_keys_license_codes_params> { new ninja_keys_license_codes_params { LicenseCodeGUID = guid, RoboTimeStamp = time } }, ref count, 0, ref added);
        }

        static void SavePhoneId(string key, string phoneId, DateTime time)
        {
            int count = 0, added = 0;
            Queries.Sync.SaveLicenseCodesPhoneIDs(new List<ninja_keys_license_codes_phoneids> { new ninja_keys_license_codes_phoneids { LicenseKey = key, PhoneId = phoneId, RoboTimeStamp = time } }, ref count, 0, ref added);
            // Adds a deletes-log row under the same key with phone id "old-" plus the id (old-P1
            // for P1). It is written directly because Queries.Sync has no insert for that table.
            SQL2.Execute(0, "INSERT INTO sync_phoneids_deletes (LicenseKey, PhoneId, RoboTimeStamp) VALUES (@p0, @p1, @p2)", key, "old-" + phoneId, time);
        }

        [Fact]
        public void HasBrandLicense_CountsPhoneIdsLinkedUnderTheScheme()
        {
            SaveCode("G1", "K1", "S1", T0);
            SavePhoneId("K1", "P1", T0);

            // Per these asserts, scheme S1 with P1 as the second argument matches and another
            // scheme does not. P1 as the fourth argument also matches, and there is no match when
            // P1 is in neither argument.
            Assert.True(Queries.Licensing.HasBrandLicense("S1", "P1", "P", ""));
            Assert.False(Queries.Licensing.HasBrandLicense("S2", "P1", "P", ""));
            Assert.True(Queries.Licensing.HasBrandLicense("S1", "X", "Y", "P1"));
            Assert.False(Queries.Licensing.HasBrandLicense("S1", "X", "Y", ""));
        }

        [Fact]
        public void GetLicenses_Since_ReturnsTheRowsAtOrAfterIt()
        {
            SaveCode("G0", "K0", "S", T0);
            SavePhoneId("K0", "P0", T0);
            SaveCode("G1", "K1", "S", T1);
            SavePhoneId("K1", "P1", T1);

            // The T0 rows fall below the inclusive bound and the T1 rows meet it, so each list
            // holds exactly one row.
            var response = Queries.Sync.GetLicenses(T1);

            Assert.Equal("G1", response.LicenseCodes.Single().GUID);
            Assert.Equal("G1", response.LicenseCodesParams.Single().LicenseCodeGUID);
            Assert.Equal("P1", response.LicenseCodesPhoneIDs.Single().PhoneId);
            Assert.Equal("old-P1", response.PhoneIdsDeletes.Single().PhoneId);
        }

        [Fact]
        public void GetLicenses_ByKey_ReturnsOnlyThatKeysRows()
        {
            // Here K0 holds the later stamp, showing that the by-key read ignores time.
            SaveCode("G0", "K0", "S", T1);
            SavePhoneId("K0", "P0", T1);
            SaveCode("G1", "K1", "S", T0);
            SavePhoneId("K1", "P1", T0);

            var response = Queries.Sync.GetLicenses("K1");

            Assert.Equal("G1", response.LicenseCodes.Single().GUID);
            Assert.Equal("G1", response.LicenseCodesParams.Single().LicenseCodeGUID);
            Assert.Equal("P1", response.LicenseCodesPhoneIDs.Single().PhoneId);
            Assert.Equal("old-P1", response.PhoneIdsDeletes.Single().PhoneId);
        }

        [Fact]
        public void SaveLicenseCodes_ReplacesTheRowWithTheSameKey()
        {
            SaveCode("G1", "K1", "S1", T0);
            // Saves the same GUID and key again. REPLACE overwrites the row, leaving one row with
            // S2 and T1; Single() would throw if both rows remained.
            SaveCode("G1", "K1", "S2", T1);

            var code = Queries.Sync.GetLicenses("K1").LicenseCodes.Single();
            Assert.Equal("S2", code.SchemeGUID);
            Assert.Equal(T1, code.RoboTimeStamp);
        }

        [Fact]
        public void DeletePhoneIDs_RemovesThosePairs()
        {
            SavePhoneId("K1", "P1", T0);
            SavePhoneId("K1", "P2", T0);
            SavePhoneId("K2", "P1", T0);
            int count = 0, deleted = 0;

            // Only the K1/P1 pair matches because both columns must be equal; K1/P2 and K2/P1
            // stay, and count also ends at 1.
            Queries.Sync.DeletePhoneIDs(new List<sync_phoneids_deletes> { new sync_phoneids_deletes { LicenseKey = "K1", PhoneId = "P1" } }, ref count, ref deleted);

            Assert.Equal(1, deleted);
            Assert.Equal("P2", Queries.Sync.GetLicenses("K1").LicenseCodesPhoneIDs.Single().PhoneId);
            Assert.Single(Queries.Sync.GetLicenses("K2").LicenseCodesPhoneIDs);
        }
    }
}
