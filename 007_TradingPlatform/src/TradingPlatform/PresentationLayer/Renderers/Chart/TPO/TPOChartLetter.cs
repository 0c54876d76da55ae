/*
 * Holds the state of a chart letter: its identifier, bar, direction, type and a migrating-POC
 * flag. Static helpers cycle a letter counter through LETTERS and pick a gradient brush for a
 * letter's position among all the letters.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
  public partial class TPOChartLetter
  {
    public const string LETTERS = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";
    private const int GRADIENT_COLORS_COUNT = 5;
    public int BarCount;
    /// <summary>
    /// Six stops of four ints each; each pair of neighbouring stops bounds one of five equal
    /// segments used by GetGradientColor.
    /// </summary>
    private static readonly int[][] GRADIENT_COLORS;

    public string Identifier { get; set; }

    public int BarIndex { get; set; }

    public bool MigratinPOC { get; set; }

    public TPOChartLetterDirection Direction { get; set; }

    public TPOChartLetterType LetterType { get; set; }

    static TPOChartLetter()
    {
      TPOChartLetter.GRADIENT_COLORS = new int[6][];
      TPOChartLetter.GRADIENT_COLORS[0] = new int[4] { 255, 255, 2, 0 };
      TPOChartLetter.GRADIENT_COLORS[1] = new int[4] { 255, 254, 203, 0 };
      TPOChartLetter.GRADIENT_COLORS[2] = new int[4] { 255, 217, 254, 0 };
      TPOChartLetter.GRADIENT_COLORS[3] = new int[4] { 255, 108, 255, 61 };
      TPOChartLetter.GRADIENT_COLORS[4] = new int[4] { 255, 0, 224, 199 };
      TPOChartLetter.GRADIENT_COLORS[5] = new int[4] { 255, 0, 3, 255 };
    }

    public TPOChartLetter()
    {
      this.Direction = TPOChartLetterDirection.None;
      this.LetterType = TPOChartLetterType.None;
    }

    public override string ToString() => this.Identifier;

    /// <summary>
    /// Steps the index through the 52 LETTERS with wraparound, so going forward from 51 gives 0 and
    /// going backward from 0 gives 51.
    /// </summary>
    public static int MoveBarCount(bool forward, int barCount)
    {
      if (forward)
      {
        ++barCount;
        if (barCount >= LETTERS.Length)
          barCount = 0;
      }
      else
      {
        --barCount;
        if (barCount < 0)
          barCount = LETTERS.Length - 1;
      }
      return barCount;
    }

    public static SolidBrush GetGradientColor(int letterIndex, int totalCount)
    {
      // Returns null when there is nothing to scale or the index is out of range, so callers must
      // handle a null brush.
      if (totalCount == 0)
        return (SolidBrush) null;
      if (letterIndex >= totalCount)
        return (SolidBrush) null;
      // Keeping letterIndex below totalCount keeps index in 0 to 4, so index + 1 stays within the
      // six stops; for example, letterIndex 7 of 20 gives index 1, a segment length of 4, and 75
      // percent of the way from stop 1 to stop 2.
      int index = (int) ((double) letterIndex / (double) totalCount / 0.2);
      double num1 = (double) totalCount / 5.0;
      double num2 = ((double) letterIndex - (double) index * num1) / num1 * 100.0;
      return ChartUtils.GetGradientColor(TPOChartLetter.GRADIENT_COLORS[index], TPOChartLetter.GRADIENT_COLORS[index + 1], num2, 255);
    }
  }
}
