' A stand-in for the maker's graphing library: FmGraph shows a recorded performance file (.pff)
' as line graphs, one band per counter, each with its own colour and its min and max on the axis.
'
' The .pff format (plain text, written by the performance monitor):
'   # computer <name>                          lines starting with # are comments; this one names the computer
'   time<TAB>counter 1<TAB>counter 2...        the header: the counter names
'   yyyy-MM-dd HH:mm:ss<TAB>value<TAB>value... one line per sample; "." is the decimal point and an
'                                              empty or unreadable value leaves a gap in the line
Namespace PerformanceGraph

    Public Class FmGraph
        Inherits Form

        Private Shared ReadOnly Colours As Color() = {Color.RoyalBlue, Color.Firebrick, Color.ForestGreen,
            Color.DarkOrange, Color.Purple, Color.Teal, Color.SaddleBrown, Color.DeepPink}
        Private fileName As String = ""
        Private computer As String = ""
        Private names As New List(Of String)
        Private times As New List(Of DateTime)
        Private rows As New List(Of Double())
        Private problem As String = ""

        Public Sub New()
            Text = "Recorded data"
            ClientSize = New Size(900, 600)
            BackColor = Color.White
            DoubleBuffered = True
            ResizeRedraw = True
        End Sub

        Public Property FileToOpen As String
            Get
                Return fileName
            End Get
            Set(value As String)
                fileName = If(value, "")
                ReadFile()
                Invalidate()
            End Set
        End Property

        Private Sub ReadFile()
            names.Clear() : times.Clear() : rows.Clear() : computer = "" : problem = ""
            Text = "Recorded data - " & Path.GetFileName(fileName)
            Dim number As Integer = 0
            Try
                For Each line As String In File.ReadAllLines(fileName)
                    number += 1
                    If line.Trim() = "" Then Continue For
                    If line.StartsWith("#") Then
                        If line.StartsWith("# computer ") Then computer = line.Substring(11).Trim()
                        Continue For
                    End If
                    Dim parts As String() = line.Split(ControlChars.Tab)
                    If names.Count = 0 Then
                        names.AddRange(parts.Skip(1).Select(Function(p) p.Trim()))
                        If names.Count = 0 Then Throw New InvalidDataException("line " & number & ": the header names no counters")
                        Continue For
                    End If
                    Dim t As DateTime
                    If Not DateTime.TryParseExact(parts(0).Trim(), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, t) Then
                        Throw New InvalidDataException("line " & number & ": """ & parts(0) & """ is not a time (yyyy-MM-dd HH:mm:ss)")
                    End If
                    Dim row(names.Count - 1) As Double
                    For i As Integer = 0 To names.Count - 1
                        If i + 1 >= parts.Length OrElse Not Double.TryParse(parts(i + 1), NumberStyles.Float, CultureInfo.InvariantCulture, row(i)) Then row(i) = Double.NaN
                    Next
                    times.Add(t)
                    rows.Add(row)
                Next
                If names.Count = 0 OrElse rows.Count = 0 Then Throw New InvalidDataException("the file holds no samples")
            Catch ex As Exception
                names.Clear()
                problem = "Cannot show " & fileName & ":" & Environment.NewLine & ex.Message
            End Try
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim w As Integer = ClientSize.Width, h As Integer = ClientSize.Height
            If names.Count = 0 Then
                g.DrawString(If(problem = "", "No file opened.", problem), Font, Brushes.DarkRed, New RectangleF(20, 20, w - 40, h - 40))
                Return
            End If
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim t0 As DateTime = times.Min(), t1 As DateTime = times.Max()
            Using bold As New Font(Font, FontStyle.Bold)
                g.DrawString(If(computer = "", "", computer & "   ") & t0.ToString("yyyy-MM-dd HH:mm:ss", inv) &
                    " - " & t1.ToString("yyyy-MM-dd HH:mm:ss", inv) & "   (" & rows.Count & " samples)", bold, Brushes.Black, 10, 8)
            End Using
            ' The legend: a colour mark and the name of each counter, wrapping as needed.
            Dim x As Single = 10, y As Single = 30
            For k As Integer = 0 To names.Count - 1
                Dim size As SizeF = g.MeasureString(names(k), Font)
                If x + size.Width + 30 > w AndAlso x > 10 Then x = 10 : y += size.Height + 4
                Using b As New SolidBrush(Colours(k Mod Colours.Length))
                    g.FillRectangle(b, x, y + 3, 14, 10)
                End Using
                g.DrawString(names(k), Font, Brushes.Black, x + 18, y)
                x += size.Width + 40
            Next
            Dim left As Integer = 80, right As Integer = w - 20, top As Integer = CInt(y) + 28, bottom As Integer = h - 30
            If right - left < 20 OrElse bottom - top < 20 Then Return
            Dim band As Single = CSng(bottom - top) / names.Count
            Dim span As Double = (t1 - t0).TotalSeconds
            For k As Integer = 0 To names.Count - 1
                Dim bTop As Single = top + k * band, bBottom As Single = top + (k + 1) * band - 6
                Dim col As Integer = k
                Dim vals As Double() = rows.Select(Function(r) r(col)).Where(Function(v) Not Double.IsNaN(v)).ToArray()
                Dim lo As Double = If(vals.Length = 0, 0, vals.Min()), hi As Double = If(vals.Length = 0, 1, vals.Max())
                Dim range As Double = If(hi > lo, hi - lo, 1)
                g.DrawRectangle(Pens.LightGray, left, bTop, right - left, bBottom - bTop)
                Using fmt As New StringFormat With {.Alignment = StringAlignment.Far}
                    g.DrawString(hi.ToString("0.##", inv), Font, Brushes.DimGray, New RectangleF(0, bTop - 2, left - 4, 16), fmt)
                    g.DrawString(lo.ToString("0.##", inv), Font, Brushes.DimGray, New RectangleF(0, bBottom - 14, left - 4, 16), fmt)
                End Using
                Using p As New Pen(Colours(k Mod Colours.Length), 2)
                    Dim last As PointF = PointF.Empty, have As Boolean = False
                    For i As Integer = 0 To rows.Count - 1
                        Dim v As Double = rows(i)(k)
                        If Double.IsNaN(v) Then have = False : Continue For
                        Dim fx As Double = If(span > 0, (times(i) - t0).TotalSeconds / span, If(rows.Count > 1, i / (rows.Count - 1), 0.5))
                        Dim pt As New PointF(CSng(left + fx * (right - left)), CSng(bBottom - 3 - (v - lo) / range * (bBottom - bTop - 6)))
                        If have Then g.DrawLine(p, last, pt) Else g.FillEllipse(p.Brush, pt.X - 1, pt.Y - 1, 2, 2)
                        last = pt : have = True
                    Next
                End Using
            Next
            g.DrawString(t0.ToString("HH:mm:ss", inv), Font, Brushes.DimGray, left, bottom + 4)
            Dim endText As String = t1.ToString("HH:mm:ss", inv)
            g.DrawString(endText, Font, Brushes.DimGray, right - g.MeasureString(endText, Font).Width, bottom + 4)
        End Sub

    End Class

End Namespace
