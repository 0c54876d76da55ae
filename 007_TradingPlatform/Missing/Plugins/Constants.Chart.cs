// Chart centre: the members of the string holder Constants the chart files read (texts absent): markers.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Constants
    {
        public const string AssignedByInstrumentContainerText = "{Constants.AssignedByInstrumentContainerText}";
        public const string Availability = "{Constants.Availability}";
        public const string Back = "{Constants.Back}";
        public const string Bottom = "{Constants.Bottom}";
        public const string COLOR = "{Constants.COLOR}";
        public const string Color = "{Constants.Color}";
        public const string CreationMode = "{Constants.CreationMode}";
        public const string Custom = "{Constants.Custom}";
        public const string CustomName = "{Constants.CustomName}";
        public const string Days = "{Constants.Days}";
        public const string DaysRangeName = "{Constants.DaysRangeName}";
        public const string DefaultCustomSessionsContainerId = "{Constants.DefaultCustomSessionsContainerId}";
        public const string ENABLE_DISPLAY = "{Constants.ENABLE_DISPLAY}";
        public const string Escape = "{Constants.Escape}";
        public const string FIX_AREA = "{Constants.FIX_AREA}";
        public const string HEIGHT = "{Constants.HEIGHT}";
        public const string HammerN = "{Constants.HammerN}";
        public const string Hours = "{Constants.Hours}";
        public const string HoursRangeName = "{Constants.HoursRangeName}";
        public const string IS_EXIST = "{Constants.IS_EXIST}";
        public const string IdNumber = "{Constants.IdNumber}";
        public const string InstrumentName = "{Constants.InstrumentName}";
        public const string IsBackground = "{Constants.IsBackground}";
        public const string IsLocked = "{Constants.IsLocked}";
        public const string IsTextAreaExist = "{Constants.IsTextAreaExist}";
        public const string IsTextAreaShown = "{Constants.IsTextAreaShown}";
        public const string Layout = "{Constants.Layout}";
        public const string LeftRay = "{Constants.LeftRay}";
        public const string Line = "{Constants.Line}";
        public const string LockC24 = "{Constants.LockC24}";
        public const string LockN24 = "{Constants.LockN24}";
        public const string Locked = "{Constants.Locked}";
        public const string LowerLevelPoint = "{Constants.LowerLevelPoint}";
        public const string Marker = "{Constants.Marker}";
        public const string Minutes = "{Constants.Minutes}";
        public const string MinutesRangeName = "{Constants.MinutesRangeName}";
        public const string Months = "{Constants.Months}";
        public const string MonthsRangeName = "{Constants.MonthsRangeName}";
        public const string MoveToBackground = "{Constants.MoveToBackground}";
        public const string NameDisplayed = "{Constants.NameDisplayed}";
        public const string Note = "{Constants.Note}";
        public const string OpacitySetting = "{Constants.OpacitySetting}";
        public const string OpenSymbolList = "{Constants.OpenSymbolList}";
        public const string Points = "{Constants.Points}";
        public const string PointsInitialized = "{Constants.PointsInitialized}";
        public const string PointsLevel = "{Constants.PointsLevel}";
        public const string PointsName = "{Constants.PointsName}";
        public const string Prefix = "{Constants.Prefix}";
        public const string RefreshData = "{Constants.RefreshData}";
        public const string RightRay = "{Constants.RightRay}";
        public const string Seconds = "{Constants.Seconds}";
        public const string SecondsRangeName = "{Constants.SecondsRangeName}";
        public const string StartX = "{Constants.StartX}";
        public const string State = "{Constants.State}";
        public const string TEXT_LOCATION = "{Constants.TEXT_LOCATION}";
        public const string TextColor = "{Constants.TextColor}";
        public const string TextColors = "{Constants.TextColors}";
        public const string TimeFrame = "{Constants.TimeFrame}";
        public const string TimeFrameConfig = "{Constants.TimeFrameConfig}";
        public const string TimeFrameSeparator = "{Constants.TimeFrameSeparator}";
        public const string TimeFrameSettings = "{Constants.TimeFrameSettings}";
        public const string Title = "{Constants.Title}";
        public const string Top = "{Constants.Top}";
        public const string Type = "{Constants.Type}";
        public const string VisibilityConfig = "{Constants.VisibilityConfig}";
        public const string Weeks = "{Constants.Weeks}";
        public const string WeeksRangeName = "{Constants.WeeksRangeName}";
        public const string WinNum = "{Constants.WinNum}";
        public const string Years = "{Constants.Years}";
        public const string YearsRangeName = "{Constants.YearsRangeName}";
    }
}
