namespace BellaVio.Models
{
    /// <summary>
    /// Base of the back-end's market records (absent from the repository). The part's subclasses carry all the fields
    /// their callers read, so the base holds none.
    /// </summary>
    internal abstract class ValratecBaseModel { }

    /// <summary>Base of the back-end's trade records (absent from the repository); see ValratecBaseModel.</summary>
    internal abstract class ValratecTradeBaseModel : ValratecBaseModel { }
}
