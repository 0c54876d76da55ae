/*
 * One changed order book level, filled positionally by CoinbaseLevel2ChangeMessageConverter: side
 * from element zero, price from element one and size from element two of each change array. It has
 * no JSON attributes because the converter sets every property directly.
 */
using Newtonsoft.Json;
using System;

namespace CoinbaseProVendor.Models
{
    class CoinbaseLevel2Update
    {
        public API.CoinbaseLevel2Type Type
        {
            get
            {
                return type;
            }
            set
            {
                type = value;
            }
        }
        private API.CoinbaseLevel2Type type;

        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }
        private double price;

        public double Size
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }
        private double size;
    }
}
