' Plain stand-in for the AJAX Control Toolkit: the two controls that TEDEF's pages declare.

''' <summary>
''' The page's script manager: the framework's ScriptManager as it is.
''' </summary>
Public Class ToolkitScriptManager
    Inherits ScriptManager
End Class

''' <summary>
''' Holds the date box it points at and the date format; it renders nothing, and the date is typed
''' in the box.
''' </summary>
Public Class CalendarExtender
    Inherits Control

    Public Property TargetControlID As String
    Public Property Format As String
End Class
