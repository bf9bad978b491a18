/*
 * Checks whether a scheme has a license code linked to any of two or three candidate phone ids, by
 * building a SQL count that joins the code and phone-id tables and escaping each value before
 * embedding it.
 */
using System;
using HelpersObnorelPublic;

using System.Text;

namespace HelpersAutoprov
{
    public partial class Queries
    {
        public partial class Licensing
        {
            public static bool HasBrandLicense(string schemeGUID, string LICID, string LICID_Left, string previousLICID)
            {
                var strSQL = new StringBuilder();
                // The join is expressed as a comma list plus the LicenseKey equality in the WHERE
                // clause.
                strSQL.AppendFormat("SELECT COUNT(*) FROM {0} AS LC, {1} AS LCP", dbTableCodes, dbTablePhoneIds);
                strSQL.Append(" WHERE LC.LicenseKey = LCP.LicenseKey");
                strSQL.AppendFormat(" AND LC.SchemeGUID='{0}'", SqlQuote(schemeGUID));
                // Only a non-empty previousLICID is added as a third candidate id.
                if (!string.IsNullOrEmpty(previousLICID))
                    strSQL.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}', '{2}')", SqlQuote(LICID), SqlQuote(LICID_Left), SqlQuote(previousLICID));
                else
                {
                    strSQL.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}')", SqlQuote(LICID), SqlQuote(LICID_Left));
                }
                // Any count above zero means a match.
                return Convert.ToInt64(SQL2.GetScalar(strSQL)) > 0;
            }

            private static string SqlQuote(string value)
            {
                // A null id becomes null, which AppendFormat writes as an empty string, so the
                // query compares against ''.
                if (value == null)
                    return null;
                // Doubling single quotes keeps a value like O'Brien inside its SQL string literal.
                return value.Replace("'", "''");
            }
        }

    }
}
