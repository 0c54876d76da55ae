// Chart centre: names the chart files take from the obfuscated generation that no repository file holds,
// written from their callers (the value area 난.난낵 is in Missing/Renderers/Chart/BarStatisticPieces.cs).

// The drawing tool views import it; nothing they use stands in it (declared so the import resolves).
namespace 낼 { }
