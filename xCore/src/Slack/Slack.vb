' Holds eight module-level xSlack.SlackHook fields. None is initialized here, so each stays
' Nothing until other code assigns it.
Namespace xCore.Slack
    Public Module Slack
        Public DefaultHook As xSlack.SlackHook
        Public OpsHook As xSlack.SlackHook
        Public OpsMonitorHook As xSlack.SlackHook
        Public BCHook As xSlack.SlackHook
        Public DefaultLongSQL As xSlack.SlackHook
        Public DefaultImap As xSlack.SlackHook
        Public FirehoseHook As xSlack.SlackHook
        Public AperiaTransHook As xSlack.SlackHook
    End Module

End Namespace
