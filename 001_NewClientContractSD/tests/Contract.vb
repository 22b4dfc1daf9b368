Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Message boxes belong to one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the shipped contract in the Word stand-in through the example host, as Word would.</summary>
Friend Module Contract
    Public Const Mapping As String = "xmlns:c='schemas.example.com/microsoft/demos/office11/contoso/pharmacontract'"
    Public ReadOnly Solution As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../solution")

    Private ReadOnly Closed As New HashSet(Of Form)

    ''' <summary>Opens the contract; its thread closes each message box that it shows, so no test waits on one.</summary>
    Public Function Open(Optional ByVal Output As TextWriter = Nothing) As WordHost.WordHost
        Dim Closer As New Timer With {.Interval = 50}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        If Closed.Add(Box) Then Box.Close()
                                    Next
                                End Sub
        Closer.Start()
        Return New WordHost.WordHost(Solution, Path.Combine(Solution, "contract.xml"), If(Output, TextWriter.Null))
    End Function

    Public Function Text(ByVal Host As WordHost.WordHost, ByVal XPath As String) As String
        Return Host.Document.SelectSingleNode(XPath, Mapping).Range.Text
    End Function

    ''' <summary>How many message boxes Action shows.</summary>
    Public Function MessageBoxes(ByVal Action As Action) As Integer
        Dim Before As Integer = Closed.Count
        Action()
        Return Closed.Count - Before
    End Function
End Module
