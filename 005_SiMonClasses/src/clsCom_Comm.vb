''' <summary>
''' Two plain data holders with no behaviour: one describes a communication device entry with
''' contact fields, usage and flags, and the other a message record typed by clsComServer's message
''' type, state and subtype enums, with five free text fields and a toggle value.
''' </summary>
Public Class clsCom_Devices
    Public Property NAME As String
    Public Property COM_TYPE As Long
    Public Property DEV_ENABLED As clsComServer.DEV_ENABLED
    Public Property CALLNR As String
    Public Property EMAIL As String
    Public Property USAGE As Long
    Public Property REPORT_ERR_CLEARED As Long
End Class

Public Class clsCom_Interface
    Public Property Error_ID As Long
    Public Property Error_NR As Long
    Public Property Msg_TYPE As clsComServer.MSGTYPE
    Public Property Msg_CALLER As String
    Public Property Msg_STATE As clsComServer.MSGSTATE
    Public Property Msg_SUBTYPE As clsComServer.MSGSUBTYPE
    Public Property Msg_OBJECT As String
    Public Property Text1 As String
    Public Property Text2 As String
    Public Property Text3 As String
    Public Property Text4 As String
    Public Property Text5 As String
    Public Property TOGGLE As Long
End Class
