/*
 * Holds an order's special instruction flags. AllOrNone, NotHeld and TryToStop are ints rather
 * than bools, so the XML must carry numbers for them, not true/false.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class SpecialInstructions
  {
    [DataMember]
    public int AllOrNone { get; set; }
    [DataMember]
    public string DoNotReduceIncreaseFlag { get; set; }
    [DataMember]
    public int NotHeld { get; set; }
    [DataMember]
    public int TryToStop { get; set; }
  }
}
