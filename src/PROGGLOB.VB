Imports System.drawing
Public Structure dataAcqDataType
    Dim nMax As Integer 'maximum number of data lines to save on screen
    Dim time() As Single 'data acq time value for marker lines and screen magnifier
    Dim header() As Byte 'space to store raw byte header for each line
    Dim y() As dataAcqSubType
End Structure

Public Structure dataAcqSubType
    Dim enable As Boolean 'validity flag for line
    Dim data() As Single 'data array
    Dim text As String 'name of data line
    Dim format As String 'format to display data
    Dim unit As String 'eng units
    Dim numLimits As Integer 'number of yScreenData to define yScreenData as valid (<0 not defined, 0 defined-not initialized yData, >| defined)
    Dim limits() As Single
End Structure

Public Structure gridType 'not used at this time 081205
    Dim enable As Boolean 'enable/disable selection flag
    Dim foreColor As Color 'line color
    Dim xNum As Integer 'number of grid lines to select
    Dim yNum As Integer 'number of grid lines to select
    Dim thickness As Single
End Structure

Public Enum myMsgBoxAnswer As Integer
    Yes = 1
    No = 2
End Enum

Public Enum myMsgBoxType As Integer
    YesNo = 1
    Ok = 2
    Critical = 3
End Enum

Public Structure cursorType
    Dim timeScreen As Single
    Dim index As Integer
    Dim thickness As Single
    Dim color As System.Drawing.Color
End Structure

Public Structure lineType
    Dim yData() As Single 'data line
    Dim yMin As Single 'min scalar
    Dim yMax As Single 'max scalar
    Dim yScreenData() As Single 'line y screen integer data
    Dim foreColor As System.Drawing.Color 'line color
    Dim thickness As Single 'none used at this time
    Dim enable As Boolean 'enable/disable flag
    Dim format As String 'not used at this time
    Dim defined As Boolean ' true if line has been selected
    Dim rescaleFlag As Boolean 'true if yMin or yMax has been changed and needs to be rescaled 01/01/06
    Dim numLimits As Integer 'number of yScreenData to define yScreenData as valid (0=yData not defined, 1=defined not valid, >(1)=defined valid)
    Dim limits() As Single
    Dim limitsScreen() As Single
End Structure

Public Structure windowType
    Dim top As Integer 'old Top
    Dim left As Integer 'old left
    Dim width As Integer
    Dim height As Integer
    Dim open As Boolean 'open flag
    Dim windowState As Integer
End Structure
