/*
 * Pairs a contract with the derivative security types listed for it and renders both as text.
 */
namespace IBApi
{
    /// <summary>
    /// Represents the search result when doing a scan for matching symbols.
    /// </summary>
    public class ContractDescription
    {
        public Contract Contract { get; set; }
        public string[] DerivativeSecTypes { get; set; }

        public ContractDescription()
        {
            this.Contract = new Contract();
        }

        public ContractDescription(Contract contract, string[] derivativeSecTypes) {
            this.Contract = contract;
            DerivativeSecTypes = derivativeSecTypes;
        }

        public override string ToString()
        {
            // DerivativeSecTypes must be set first, since the parameterless constructor leaves it
            // null and string.Join rejects a null array.
            return $"{this.Contract} derivativeSecTypes [{string.Join(", ", this.DerivativeSecTypes)}]";
        }
    }
}
