' Stand-in for AjaxControlToolkit, which no package registry here serves: the two extenders the
' schedule page uses, with only the properties its markup sets. They render nothing themselves: the
' calendar shows its format in the target box, where the date is typed, and its button moves there;
' the filter lets only digits be typed into its target.

Namespace AjaxControlToolkit

    Public MustInherit Class ExtenderStandIn
        Inherits Control

        Public Property TargetControlID As String

        Protected Function Target() As WebControl
            Return NamingContainer.FindControl(TargetControlID)
        End Function
    End Class

    Public Class CalendarExtender
        Inherits ExtenderStandIn

        Public Property Format As String
        Public Property PopupButtonID As String

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Dim box As WebControl = Target()
            box.Attributes("placeholder") = Format
            Dim button As WebControl = NamingContainer.FindControl(PopupButtonID)
            button.Attributes("onclick") = "document.getElementById('" & box.ClientID & "').focus(); return false;"
        End Sub
    End Class

    Public Class FilteredTextBoxExtender
        Inherits ExtenderStandIn

        ' "Numbers", the one filter the page sets: keys other than digits are refused.
        Public Property FilterType As String

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If FilterType = "Numbers" Then
                Target().Attributes("onkeypress") = "return event.charCode < 32 || /[0-9]/.test(String.fromCharCode(event.charCode));"
            End If
        End Sub
    End Class

End Namespace
