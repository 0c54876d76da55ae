/*
 * Holds the parsed parts of derivative symbols as plain mutable records. FutureInformation keeps a
 * future's full name, its root (the text before the contract code), a continuous flag and an
 * expiration month. OptionInformation keeps an option's underlier, full name, expiration, call or
 * put side and strike. DerivativeInfoParser fills both types and returns null instead of a partly
 * filled object when a name cannot be read. Neither class checks the values it is given.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace IQFeedVendor.DerivativeInfoParcer
{
    public class FutureInformation
    {
        private string _fullName;
        private string _shortName;
        /// <summary>
        /// The future parser in DerivativeInfoParser always sets this to false.
        /// </summary>
        private bool _isContinuous;

        /// <summary>
        /// ParseFutureName always sets this to the first day of the expiration month, so the day
        /// part carries no meaning for futures.
        /// </summary>
        private DateTime _expirationDate;

        public string FullName
        {
            get
            {
                return _fullName;
            }
            set
            {
                _fullName = value;
            }
        }
        public string ShortName
        {
            get
            {
                return _shortName;
            }
            set
            {
                _shortName = value;
            }
        }
        public bool IsContinuous
        {
            get
            {
                return _isContinuous;
            }
            set
            {
                _isContinuous = value;
            }
        }
        public DateTime ExpirationDate
        {
            get
            {
                return _expirationDate;
            }
            set
            {
                _expirationDate = value;
            }
        }
    }

    /// <summary>
    /// Filled by the two option parsers. The full-name parser sets every property. The short-name
    /// parser sets the expiration to the first day of a month.
    /// </summary>
    public class OptionInformation
    {
        private string _underlier;
        private string _fullName;
        private DateTime _expirationDate;
        private OptionType _optionType;
        private double _strikePrice;

        public string UnderlierName
        {
            get
            {
                return _underlier;
            }
            set
            {
                _underlier = value;
            }
        }

        public string FullName
        {
            get
            {
                return _fullName;
            }
            set
            {
                _fullName = value;
            }
        }

        public DateTime ExpirationDate
        {
            get
            {
                return _expirationDate;
            }
            set
            {
                _expirationDate = value;
            }
        }

        public OptionType OptionType
        {
            get
            {
                return _optionType;
            }
            set
            {
                _optionType = value;
            }
        }

        public double StrikePrice
        {
            get
            {
                return _strikePrice;
            }
            set
            {
                _strikePrice = value;
            }
        }

        /// <summary>
        /// Both the short date and the strike are formatted with the current culture, so the same
        /// option can give different text under different regional settings. For example, a 19
        /// March 2024 expiry, strike 150 and a call side give the date, the separator, "150", the
        /// separator and "Call".
        /// </summary>
        public override string ToString()
        {
            return $"{ExpirationDate.ToShortDateString()}{IQConstants.ExpirationAndStrikePriceSeparator}{StrikePrice}{IQConstants.ExpirationAndStrikePriceSeparator}{OptionType}";
        }
    }
}
