Option Strict Off
Option Explicit On
Public Structure realTimeDataSubType
    Dim enable As Boolean
    Dim name As String
    Dim cal As Single
    Dim raw As Single
    Dim volts As Single
    Dim formatStr As String
    Dim unitStr As String
    Dim onString As String
    Dim offString As String
    Dim highlight As Boolean
    Dim validFlag As Byte
    Dim skipFlag As Boolean
    Dim errorFlag As Boolean
    Dim firstTransitionFlag As Boolean
End Structure

Public Structure realTimeDataType
    Dim solenoidPercent() As realTimeDataSubType
    Dim solenoidStatus() As Byte
    Dim solenoidArm() As realTimeDataSubType
    Dim solenoidGear() As realTimeDataSubType
    Dim solenoidDigitalOut() As Byte
    Dim solenoidOverCurrentCounter() As Byte
    Dim solenoidTime() As Single
    Dim solenoidValue() As Single
    Dim tps As realTimeDataSubType
    Dim map As realTimeDataSubType
    Dim pressure As realTimeDataSubType
    Dim lambda As realTimeDataSubType
    Dim rpm As realTimeDataSubType
    Dim speed As realTimeDataSubType
    Dim inputFrequency As Single
    Dim userAnalog() As realTimeDataSubType
    Dim boardTemp() As realTimeDataSubType
    Dim batteryVoltage As realTimeDataSubType
    Dim systemTemperature As realTimeDataSubType
    Dim systemLockOut As Byte
    Dim speedCounter As UInteger
    Dim dataAcqEvent As Byte
    Dim waterMethPercent As realTimeDataSubType
    Dim wheeliePercent As realTimeDataSubType
    Dim wheelieVolt As realTimeDataSubType
    Dim dataAcqWrapFlag As Byte
    Dim dataAcqPage As Short
    Dim sfmSubSubSector As Single
    Dim sfmSubSector As Single
    Dim dataAcqFileIndex As Byte
    Dim heaterState As Byte
    Dim heaterOverCurrentFlag As Byte
    Dim heaterOverCurrentCounter As Byte
    Dim hearterCurrentUnits As Single
    Dim outputCurrent0 As Single
    Dim outputCurrent1 As Single
    Dim outputCurrent2 As Single
    Dim outputCurrent3 As Single
    Dim systemError As Byte
    Dim current() As Single
    Dim currentIsr() As Single
    Dim currentMax() As Single
    Dim currentBits() As UShort
    Dim currentIsrBits() As UShort
    Dim isrCount() As Byte
    Dim ecuInDebugMode As Byte
End Structure
