Namespace Global.SiMon_ViewerLibrary.My_Resources

    ''' <summary>
    ''' Texts of the diagram export page (simonDiagramDataExport.xaml), read from the DataExport_*
    ''' entries of SiMon_Languages in the current UI culture.
    ''' </summary>
    Public Class My_Resources_Diagrams_Options_Widget

        ''' <summary>
        ''' Returns Nothing when the key is absent. If Resources.Culture is Nothing, ResourceManager
        ''' uses the current UI culture and falls back to the neutral resources.
        ''' </summary>
        Private Shared Function GetText(key As String) As String
            Return SiMon_Languages.Resources.ResourceManager.GetString(key, SiMon_Languages.Resources.Culture)
        End Function

        ''' <summary>
        ''' Each property looks its text up again on every read, and nothing is cached, so a change
        ''' of Resources.Culture shows up on the next access.
        ''' </summary>
        Public Shared ReadOnly Property DataExport_AppendTimeStamp As String
            Get
                Return GetText("DataExport_AppendTimeStamp")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_ExportFilename As String
            Get
                Return GetText("DataExport_ExportFilename")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_ExportFolder As String
            Get
                Return GetText("DataExport_ExportFolder")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_FillMissingValues As String
            Get
                Return GetText("DataExport_FillMissingValues")
            End Get
        End Property
        ''' <summary>
        ''' Each property passes its own name as the key, so a property and its resource entry must
        ''' be renamed together. A mistyped key yields Nothing rather than an exception.
        ''' </summary>
        Public Shared ReadOnly Property DataExport_OnlyExportVisibleItems As String
            Get
                Return GetText("DataExport_OnlyExportVisibleItems")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_OpenContainingFolder As String
            Get
                Return GetText("DataExport_OpenContainingFolder")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_OverwriteIfExists As String
            Get
                Return GetText("DataExport_OverwriteIfExists")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_ResultingPath As String
            Get
                Return GetText("DataExport_ResultingPath")
            End Get
        End Property
        Public Shared ReadOnly Property DataExport_SelectExportDirectory As String
            Get
                Return GetText("DataExport_SelectExportDirectory")
            End Get
        End Property
        ''' <summary>
        ''' A new text is added the same way: a Shared ReadOnly property whose Get passes its own
        ''' name to GetText.
        ''' </summary>
        Public Shared ReadOnly Property DataExport_Start As String
            Get
                Return GetText("DataExport_Start")
            End Get
        End Property

    End Class

End Namespace
