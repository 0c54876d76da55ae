/*
 * A note-marker chart tool that uses the quote X-mark icon as its symbol, reports the NoteMarker
 * drawing type and turns on its text area.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Helpers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class NoteMarkerDataCacheTool : SymbolNoteDataCacheTool
{
    private const string WriteIconSymbol = "\uE946";

    public override string SymbolCode => IconProvider.QuoteXMarkKey;

    public override DrawingType Type => DrawingType.NoteMarker;

    public NoteMarkerDataCacheTool()
    {
        IsTextAreaExist = true;
    }
}
