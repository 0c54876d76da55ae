namespace TradingPlatform.BusinessLayer;

/// <summary>A keyboard key as the host window reports it (and the extra keys of hotkey keyboards).</summary>
public enum NativeKey
{
    None,
    Back, Tab, Enter, Pause, CapsLock, Escape, Space, PageUp, PageDown, End, Home, Left, Up, Right, Down,
    PrintScreen, Insert, Delete,
    D0, D1, D2, D3, D4, D5, D6, D7, D8, D9,
    A, B, C, D, E, F, G, H, I, J, K, L, M, N, O, P, Q, R, S, T, U, V, W, X, Y, Z,
    LWin, RWin, Apps,
    NumPad0, NumPad1, NumPad2, NumPad3, NumPad4, NumPad5, NumPad6, NumPad7, NumPad8, NumPad9,
    Add, Subtract,
    F1, F2, F3, F4, F5, F6, F7, F8, F9, F10, F11, F12, F13, F14, F15, F16, F17, F18, F19, F20, F21, F22, F23, F24,
    NumLock, Scroll,
    LeftShift, RightShift, LeftCtrl, RightCtrl, LeftAlt, RightAlt,
    Oem1, OemPlus, OemComma, OemMinus, OemPeriod, OemTilde, Oem4, Oem6, Oem7,
    Bar0, Bar1, Bar2, Bar3, Bar4, Bar5, Bar6, Bar7, Bar8, Bar9,
    Tick, Line, SecondUnit, MinuteUnit, HourUnit, DayUnit, WeekUnit,
    Black, Blue, Brown, Green, Magenta, Orange, Pink, Red, White, Yellow,

    Esc = Escape,
    Return = Enter,
    Prior = PageUp,
    Next = PageDown,
    ControlLeft = LeftCtrl,
    ControlRight = RightCtrl,
    s = S, // the watchlist's save hotkey
}
