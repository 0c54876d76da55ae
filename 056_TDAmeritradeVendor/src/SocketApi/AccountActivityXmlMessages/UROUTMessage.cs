/*
 * Maps one account-activity XML message onto six properties. XmlSerializer reads it through the
 * XmlRoot and XmlType attributes, and DataContractSerializer reads it through DataContract and
 * DataMember, with all three attributes bound to the same XML namespace. The properties only pass
 * values through to private fields, and OrderGroupID and Order are nested objects read in the same
 * pass.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
    [XmlRoot(Namespace = "urn:xmlns:beb.ameritrade.com")]
    [XmlType(Namespace = "urn:xmlns:beb.ameritrade.com")]
    [DataContract(Namespace = "urn:xmlns:beb.ameritrade.com")]
    public class UROUTMessage
    {
        /// <summary>
        /// The private fields carry no DataMember, so DataContractSerializer goes through the
        /// marked properties only. Because no Order is set, it writes and expects them
        /// alphabetically, with ActivityTimestamp first and OrderGroupID last, not in declaration
        /// order.
        /// </summary>
        private OrderGroupID orderGroupID;

        private DateTime activityTimestamp;

        private Order order;

        private string orderDestination;

        private string internalExternalRouteInd;

        /// <summary>
        /// Left at 0.0 when the element is absent, which reads the same as a real zero quantity.
        /// </summary>
        private double cancelledQuantity;

        [DataMember]
        public OrderGroupID OrderGroupID
        {
            get
            {
                return orderGroupID;
            }
            set
            {
                orderGroupID = value;
            }
        }

        [DataMember]
        public DateTime ActivityTimestamp
        {
            get
            {
                return activityTimestamp;
            }
            set
            {
                activityTimestamp = value;
            }
        }

        [DataMember]
        public Order Order
        {
            get
            {
                return order;
            }
            set
            {
                order = value;
            }
        }

        [DataMember]
        public string OrderDestination
        {
            get
            {
                return orderDestination;
            }
            set
            {
                orderDestination = value;
            }
        }

        [DataMember]
        public string InternalExternalRouteInd
        {
            get
            {
                return internalExternalRouteInd;
            }
            set
            {
                internalExternalRouteInd = value;
            }
        }

        [DataMember]
        public double CancelledQuantity
        {
            get
            {
                return cancelledQuantity;
            }
            set
            {
                cancelledQuantity = value;
            }
        }
    }
}
