Option Explicit On
Imports System.Runtime.InteropServices

''' <summary>
''' A GUID value split into its parts
''' </summary>
Public Structure GUID
    Public Data1 As Integer
    Public Data2 As Short
    Public Data3 As Short
    Public Data4 As Char()

    ''' <summary>
    ''' Data4 is an array, so this keeps the caller's array itself, and later changes to it show
    ''' here.
    ''' </summary>
    Friend Sub New(ByVal newData1 As Integer, ByVal newData2 As Short, ByVal newData3 As Short, ByVal newData4 As Char())
        Me.Data1 = newData1
        Me.Data2 = newData2
        Me.Data3 = newData3
        Me.Data4 = newData4
    End Sub
End Structure

' Implement the RECT Struc to track the location of the GUI
<StructLayout(LayoutKind.Sequential)> _
Public Structure RECT
    ''' <summary>
    ''' Sequential layout keeps Left, Top, Right, Bottom in this order in memory. Width is Right
    ''' minus Left, so 300 minus 100 gives 200.
    ''' </summary>
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

' Serial number and product number of a computer
Public Structure SERIAL_PRODUCTNUMBER
    ''' <summary>
    ''' Fields declared with Dim in a Structure are Public, and each starts as Nothing.
    ''' </summary>
    Dim serial As String
    Dim productnumbername As String
End Structure

' Track what triggered the call
Public Structure TRIGGER_OPTIONS
    ''' <summary>
    ''' Every option is a String and is Nothing until it is set.
    ''' </summary>
    Dim option_RunasService As String
    Dim option_NoTray As String
    Dim option_WeekOnly As String
    Dim option_hideErrors As String
    Dim option_Nocache As String
    Dim option_alwaysping As String
    Dim option_Debug As String
End Structure
