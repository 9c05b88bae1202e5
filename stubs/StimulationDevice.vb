' STAND-IN for the stimulation hardware (the implants' research interface): output 0 is the left
' ear, output 1 the right ear. It reads the two stimulus files it is given, "plays" them for the
' time their pulses take and writes one line per stimulation to standard output.
Option Explicit On

Imports System.IO

Public Class StimulationDevice
    Private mConnected(1) As Boolean
    Private mFiles(1) As String
    Private mPulses(1) As Integer
    Private mDuration As Long   'ms the loaded pulses take
    Private mEnd As Date = Date.MinValue

    Public Sub Connect(ByVal lOutput As Integer)
        mConnected(lOutput) = True
    End Sub

    Public Sub Disconnect(ByVal lOutput As Integer)
        mConnected(lOutput) = False
        mFiles(lOutput) = Nothing
    End Sub

    ''' <summary>Loads a left and a right stimulus file. Returns "" or an error text.</summary>
    Public Function Load(ByVal szLeft As String, ByVal szRight As String) As String
        Dim szFiles() As String = {szLeft, szRight}
        Dim lMicro(1) As Long
        For lOutput As Integer = 0 To 1
            If Not mConnected(lOutput) Then Return "Device: output " & lOutput & " is not connected."
            If Not File.Exists(szFiles(lOutput)) Then Return "Device: stimulus file not found: " & szFiles(lOutput)
        Next
        For lOutput As Integer = 0 To 1
            mFiles(lOutput) = szFiles(lOutput)
            mPulses(lOutput) = 0
            For Each szLine As String In File.ReadAllLines(szFiles(lOutput))
                Dim szParts() As String = szLine.Split(" "c)
                If szParts.Length < 3 Then Continue For
                mPulses(lOutput) += 1
                lMicro(lOutput) += CLng(Val(szParts(2)))
            Next
        Next
        mDuration = Math.Max(lMicro(0), lMicro(1)) \ 1000
        Return ""
    End Function

    Public Function Start() As String
        If mFiles(0) Is Nothing Or mFiles(1) Is Nothing Then Return "Device: no stimulus loaded."
        Console.WriteLine("Stimulation: left " & Path.GetFileName(mFiles(0)) & " (" & mPulses(0) & " pulses), right " & _
                          Path.GetFileName(mFiles(1)) & " (" & mPulses(1) & " pulses)")
        mEnd = Now.AddMilliseconds(mDuration)
        Return ""
    End Function

    Public ReadOnly Property IsReady() As Boolean
        Get
            Return Now >= mEnd
        End Get
    End Property
End Class
