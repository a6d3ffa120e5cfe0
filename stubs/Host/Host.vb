' Stand-in for Microsoft Excel loading the add-in, which can't be had here. It does what Excel and
' VSTO do when they load MarketValues, and no more: it starts ThisAddIn on an Excel stand-in with one
' empty sheet, shows the add-in's ribbon, and calls its buttons by name as Office does through
' IDispatch. Start: mono Host.exe [button id ...]
Imports System.Drawing
Imports System.Reflection
Imports System.Xml.Linq
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Public Class OfficeHost
    Implements Office.IRibbonUI

    Public ReadOnly Application As New Excel.Application()
    Public ReadOnly Ribbon As Office.IRibbonExtensibility
    Public ReadOnly CustomUI As XDocument

    ''' <summary>
    ''' Loads the add-in: hands it the Application, asks for its ribbon, reads the ribbon's XML and
    ''' calls its onLoad.
    ''' </summary>
    Public Sub New()
        Dim addIn As New MarketValues.ThisAddIn()
        addIn.Load(Application)
        Ribbon = addIn.RequestRibbon()
        CustomUI = XDocument.Parse(Ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
        Callback(CustomUI.Root.@onLoad, Me)
    End Sub

    Public ReadOnly Property Buttons As IEnumerable(Of XElement)
        Get
            Return CustomUI.Descendants().Where(Function(e) e.Name.LocalName = "button")
        End Get
    End Property

    ''' <summary>
    ''' Calls a ribbon callback by its name in the XML.
    ''' </summary>
    Public Function Callback(name As String, argument As Object) As Object
        Return Ribbon.GetType().InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, Ribbon, {argument})
    End Function

    ''' <summary>
    ''' A button without getEnabled is enabled.
    ''' </summary>
    Public Function IsEnabled(button As XElement) As Boolean
        Return button.@getEnabled Is Nothing OrElse CBool(Callback(button.@getEnabled, New Control()))
    End Function

    ''' <summary>
    ''' Presses a button: its onAction runs only if it is enabled, and an exception from it is
    ''' reported as Office reports an add-in error.
    ''' </summary>
    Public Sub Click(id As String)
        Dim button As XElement = Buttons.FirstOrDefault(Function(b) b.@id = id)
        If button Is Nothing Then
            Console.WriteLine(id & ": nessun pulsante con questo id")
        ElseIf Not IsEnabled(button) Then
            Console.WriteLine(id & ": disabilitato")
        Else
            Try
                Callback(button.@onAction, New Control())
            Catch ex As TargetInvocationException
                Console.WriteLine("Errore nel componente aggiuntivo MarketValues (" & button.@onAction & "): " & ex.InnerException.Message)
            End Try
        End If
    End Sub

    Private Class Control
        Implements Office.IRibbonControl
    End Class

    Public Shared Sub Main(args As String())
        Dim host As New OfficeHost()
        For Each button In host.Buttons
            Dim image As Bitmap = host.Callback(button.@getImage, New Control())
            Console.WriteLine(button.@id & " """ & button.@label & """ abilitato: " & host.IsEnabled(button) & ", immagine " & image.Width & "x" & image.Height)
        Next
        For Each id In args
            host.Click(id)
        Next
        Dim sheet As Excel.Worksheet = host.Application.ActiveSheet
        Dim used As Excel.Range = sheet.UsedRange
        For r As Integer = used.Row To used.Row + used.Rows.Count - 1
            For c As Integer = used.Column To used.Column + used.Columns.Count - 1
                Dim value As Object = sheet.Cells(r, c).Value
                If value IsNot Nothing Then Console.WriteLine("(" & r & "," & c & ") " & value.ToString())
            Next
        Next
    End Sub

End Class
