/*
 * Holds one market's definition as mutable public properties, each reading and writing its own
 * private backing field with no checks, so values stay exactly as assigned.
 */
namespace LorneRix.API.REST.Models
{
    public class Marketdefinition
    {
        private string _marketID;
        private string _minPriceIncrement;
        private string _priceCode;
        /// <summary>
        /// The only numeric field; it defaults to 0 until set, while the price-related fields above
        /// stay unparsed strings.
        /// </summary>
        private float _tickValue;
        private string _vpt;

        public string marketID
        {
            get { return _marketID; }
            set { _marketID = value; }
        }

        public string minPriceIncrement
        {
            get { return _minPriceIncrement; }
            set { _minPriceIncrement = value; }
        }

        public string priceCode
        {
            get { return _priceCode; }
            set { _priceCode = value; }
        }

        public float tickValue
        {
            get { return _tickValue; }
            set { _tickValue = value; }
        }

        public string vpt
        {
            get { return _vpt; }
            set { _vpt = value; }
        }
    }

    
}
