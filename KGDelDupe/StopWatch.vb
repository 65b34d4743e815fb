' Measures elapsed milliseconds between startCounter and stopCounter using Environment.TickCount,
' and prints labelled start and result lines to the console. Both constructors start timing
' immediately.
Option Strict On
Public Class StopWatch
    Private t1 As Integer
    Private sName As String
    Private bStart As Boolean

    Public Sub New(ByVal str As String)
        sName = str
        Me.startCounter()
    End Sub
    Public Sub New()
        ' Without a label, the tick count at construction becomes the name.
        sName = Environment.TickCount.ToString
        Me.startCounter()
    End Sub
    Public Sub startCounter()
        bStart = True
        Console.WriteLine("{0}: Start!!", sName)
        t1 = Environment.TickCount
    End Sub
    Public Sub stopCounter()
        If bStart Then
            ' t1 changes here from the start tick to the elapsed span. A second stopCounter prints
            ' NOT STARTED because bStart is cleared.
            t1 = Environment.TickCount - t1
            Me.viewCounter()
            bStart = False
        Else
            Console.WriteLine("{0}: NOT STARTED", sName)
        End If
    End Sub
    Public Sub resetCounter()
        ' bStart is left as it is, so a stopCounter after this while running reports the raw
        ' TickCount.
        t1 = 0
    End Sub
    Public Sub viewCounter()
        Console.WriteLine("{0}: {1}msec", sName, t1)
    End Sub

End Class
