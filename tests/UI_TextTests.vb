Imports System.Reflection
Imports BraviMex.My.Resources

Public Class UI_TextTests
    <Fact>
    Public Sub EveryWindowTextLoadsFromTheProgramResources()
        ' Finds every static non-public String property of UI_Text; adding or removing a text
        ' changes the expected count of 66.
        Dim texts = GetType(UI_Text).GetProperties(BindingFlags.Static Or BindingFlags.NonPublic).Where(Function(p) p.PropertyType Is GetType(String))
        Assert.Equal(66, texts.Count())
        For Each text As PropertyInfo In texts
            ' The property name is passed as the failure message, so a blank text is reported by
            ' name.
            Assert.False(String.IsNullOrWhiteSpace(CStr(text.GetValue(Nothing))), text.Name)
        Next
        Assert.Equal("OK", UI_Text.ButtonOK)
    End Sub
End Class
