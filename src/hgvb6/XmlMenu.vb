Namespace hgvb6
''' <summary>
''' A menu of a form with its MenuItems, read and written in the shape that
''' VB6FormProcessor.ProcessMenu gives them; parsing is XmlControl's.
''' </summary>
Public Class XmlMenu
    Inherits XmlControl

    Public Overloads Sub Init(ByRef robjForm As Object)
        Init(0, robjForm)
    End Sub

    Friend Shadows Sub AddXML(ByRef xmlTextWriter As System.Xml.XmlTextWriter)
        WriteMenu(Me, xmlTextWriter)
    End Sub

    Private Shared Sub WriteMenu(ByVal menu As XmlControl, ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartElement(menu.ControlType)
        writer.WriteAttributeString("Name", menu.Name)
        writer.WriteAttributeString("Caption", menu.Caption)
        If menu.Controls.Count > 0 Then
            writer.WriteStartElement("MenuItems")
            For Each item As XmlControl In menu.Controls
                WriteMenu(item, writer)
            Next
            writer.WriteEndElement()
        End If
        writer.WriteEndElement()
    End Sub
End Class
End Namespace
