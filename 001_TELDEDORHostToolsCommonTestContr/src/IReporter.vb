''' <summary>
''' Declares the sink that test code writes report text to. The enum has three base panes, Standard,
''' Other and Both, and every other member equals one of them, so code that branches on the value
''' sees only those three. Callers clear or append text, format 32- or 64-bit bit fields through a
''' format string, and get or set the active pane.
''' </summary>
Public Interface IReporter

    Enum ReportWindows
        Standard
        Other
        Both
        ' Names the test classes use for the same panes.
        Main = Standard
        DEFAULT_WINDOW = Standard
        REPORT = Standard
        CONSOLE = Standard
        TESTER_IF = Standard
        RPT_INFO = Standard
        RPT_ERROR = Standard
        LIVE = Standard
        HyperTerminal = Standard
        Results = Standard
        RESULT = Standard
        SIGNAL = Standard
        TEST_WINDOW = Standard
        TEXT = Standard
        Table = Other
        STATS_WINDOW = Other
        INFO = Other
        MainError = Both
        SUMMARY_WINDOW = Both
        ALERTS = Both
        All = Both
    End Enum

    'Report to details textbox
    Sub Clear(ByVal aReportWindow As ReportWindows)
    Sub Report(ByVal aReportWindow As ReportWindows, ByVal aReportText As String)

    Sub ReportBits(ByVal aReportWindow As ReportWindows, ByVal aFormatString As String, ByVal aBitField As UInt32)
    Sub ReportBits(ByVal aReportWindow As ReportWindows, ByVal aFormatString As String, ByVal aBitField As ULong)

    Property ActiveReportWindow() As ReportWindows
End Interface
