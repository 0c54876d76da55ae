/*
 * Carries the fields of one commission report and defines equality by ExecId alone, compared
 * ordinally and case-sensitively, so two reports with the same execution id are equal whatever
 * their amounts. The constructor zeroes the numeric fields but leaves ExecId and Currency null.
 */
using System;
using System.Collections.Generic;

namespace IBApi
{
    public class CommissionReport
    {
        public string ExecId
        {
            get;
            set;
        }
        public double Commission
        {
            get;
            set;
        }/*!< Commission for this commission report*/
        public string Currency
        {
            get;
            set;
        }/*!< Currency of this commission*/
        public double RealizedPNL
        {
            get;
            set;
        } /*!< Realized profit or loss for this commission*/
        public double Yield
        {
            get;
            set;
        }
        public int YieldRedemptionDate { get; set; }

        public CommissionReport()
        {
            Commission = 0;
            RealizedPNL = 0;
            Yield = 0;
            YieldRedemptionDate = 0;
        }

        /// <summary>
        /// Returns false for null or for another type; otherwise only ExecId decides, and two null
        /// ExecIds count as equal.
        /// </summary>
        public override bool Equals(object p_other)
        {
            bool retValue = false;

            CommissionReport other = p_other as CommissionReport;

            if (other == null)
                return retValue;

            if (ReferenceEquals(this, p_other))
                return true;

            retValue = string.Equals(ExecId, other.ExecId, StringComparison.Ordinal);

            return retValue;
        }


        public override int GetHashCode()
        {
            int hashCode = 662669467;
            // Derived only from ExecId, so reports that are equal under Equals share a hash code.
            hashCode *= -1521134295 + EqualityComparer<string>.Default.GetHashCode(ExecId);
            return hashCode;
        }
    }
}
