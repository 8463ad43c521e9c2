' Accepts punch-through helper data to insert it or update an existing entry.
Imports System.Net.WebSockets
Imports WebSockets.Common

Public Interface IPunchThroughMessageHandler
    Sub InsertOrUpdatePunchThrough(punchThroughData As Punchthrough.clsPunchThroughHelper)
End Interface
