Namespace GeoData
    ''' <summary>
    ''' Cell-by-cell raster arithmetic: an expression over rasters A to D, and no-data replacement.
    ''' </summary>
    Friend Module RasterCalculatorFactory
        ''' <summary>
        ''' Evaluates sExpression on each cell of the given rasters (all of one size; Nothing where
        ''' a slot is empty) into a Float32 raster at sOutRasterName, no data -9999. The expression
        ''' takes numbers, the names A to D, + - * / ^, unary minus, brackets, the comparisons
        ''' &lt; &lt;= &gt; &gt;= = &lt;&gt; (1 true, 0 false) and the functions abs, sqrt, exp, log
        ''' (natural), log10, sin, cos and tan. A cell is no data where a raster it names has none
        ''' or the result is not a finite number. Nothing when the expression does not parse, names an
        ''' empty slot, or the sizes differ.
        ''' </summary>
        Friend Function Calculate(ByVal sOutRasterName As String, ByVal rasterA As RasterFile, ByVal rasterB As RasterFile,
                                  ByVal rasterC As RasterFile, ByVal rasterD As RasterFile, ByVal sExpression As String) As RasterFile
            Dim rasters As RasterFile() = {rasterA, rasterB, rasterC, rasterD}
            Dim used(3) As Boolean
            Dim pos As Integer = 0
            Dim expr As Func(Of Double(), Double)
            Try
                expr = ParseComparison(sExpression, pos, used)
                SkipSpaces(sExpression, pos)
                If pos < sExpression.Length Then Return Nothing
            Catch ex As FormatException
                Return Nothing
            End Try
            Dim template As RasterFile = rasters.FirstOrDefault(Function(r) r IsNot Nothing)
            If template Is Nothing Then Return Nothing
            Dim values(3)() As Double, nd(3) As Double?
            For k As Integer = 0 To 3
                If used(k) AndAlso rasters(k) Is Nothing Then Return Nothing
                If rasters(k) Is Nothing Then Continue For
                If rasters(k).Width <> template.Width OrElse rasters(k).Height <> template.Height Then Return Nothing
                values(k) = rasters(k).ReadValues(1)
                nd(k) = rasters(k).NoData(1)
            Next
            Dim n As Integer = template.Width * template.Height
            Dim out(n - 1) As Double, cell(3) As Double
            For i As Integer = 0 To n - 1
                out(i) = 0
                For k As Integer = 0 To 3
                    If values(k) Is Nothing Then Continue For
                    cell(k) = values(k)(i)
                    If used(k) AndAlso nd(k).HasValue AndAlso cell(k) = nd(k).Value Then out(i) = Double.NaN
                Next
                If Not Double.IsNaN(out(i)) Then out(i) = expr(cell)
                If Double.IsNaN(out(i)) OrElse Double.IsInfinity(out(i)) Then out(i) = GridConstants.OutNoData
            Next
            Return RasterFile.CreateLike(sOutRasterName, template, out, GridConstants.OutNoData)
        End Function

        ''' <summary>
        ''' A copy of inRaster (its type and no-data value; -9999 when it has none) whose no-data
        ''' cells hold dValue.
        ''' </summary>
        Friend Function ReplaceNoData(ByVal inRaster As RasterFile, ByVal sOutRasterName As String, ByVal dValue As Double) As RasterFile
            Dim values As Double() = inRaster.ReadValues(1)
            Dim nd As Double? = inRaster.NoData(1)
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value Then values(i) = dValue
            Next
            Return RasterFile.CreateLike(sOutRasterName, inRaster, values, If(nd.HasValue, nd.Value, GridConstants.OutNoData), inRaster.DataType)
        End Function

        ''' <summary>
        ''' A copy of inRaster whose no-data cells take the cells of replaceRaster (of the same size)
        ''' where that holds data. Nothing when the sizes differ.
        ''' </summary>
        Friend Function ReplaceNoData(ByVal inRaster As RasterFile, ByVal sOutRasterName As String, ByVal replaceRaster As RasterFile) As RasterFile
            If replaceRaster.Width <> inRaster.Width OrElse replaceRaster.Height <> inRaster.Height Then Return Nothing
            Dim values As Double() = inRaster.ReadValues(1), other As Double() = replaceRaster.ReadValues(1)
            Dim nd As Double? = inRaster.NoData(1), ndOther As Double? = replaceRaster.NoData(1)
            For i As Integer = 0 To values.Length - 1
                If nd.HasValue AndAlso values(i) = nd.Value AndAlso Not (ndOther.HasValue AndAlso other(i) = ndOther.Value) Then values(i) = other(i)
            Next
            Return RasterFile.CreateLike(sOutRasterName, inRaster, values, If(nd.HasValue, nd.Value, GridConstants.OutNoData), inRaster.DataType)
        End Function

        Private Sub SkipSpaces(ByVal s As String, ByRef pos As Integer)
            While pos < s.Length AndAlso Char.IsWhiteSpace(s(pos))
                pos += 1
            End While
        End Sub

        ''' <summary>
        ''' True, and past it, when op comes next.
        ''' </summary>
        Private Function Accept(ByVal s As String, ByRef pos As Integer, ByVal op As String) As Boolean
            SkipSpaces(s, pos)
            If String.CompareOrdinal(s, pos, op, 0, op.Length) <> 0 Then Return False
            pos += op.Length
            Return True
        End Function

        ''' <summary>
        ''' comparison := sum [ ("&lt;=" | "&gt;=" | "&lt;&gt;" | "&lt;" | "&gt;" | "=") sum ]
        ''' </summary>
        Private Function ParseComparison(ByVal s As String, ByRef pos As Integer, ByVal used As Boolean()) As Func(Of Double(), Double)
            Dim a As Func(Of Double(), Double) = ParseSum(s, pos, used)
            For Each op As String In New String() {"<=", ">=", "<>", "<", ">", "="}
                If Accept(s, pos, op) Then
                    Dim b As Func(Of Double(), Double) = ParseSum(s, pos, used)
                    Select Case op
                        Case "<=" : Return Function(v) If(a(v) <= b(v), 1, 0)
                        Case ">=" : Return Function(v) If(a(v) >= b(v), 1, 0)
                        Case "<>" : Return Function(v) If(a(v) <> b(v), 1, 0)
                        Case "<" : Return Function(v) If(a(v) < b(v), 1, 0)
                        Case ">" : Return Function(v) If(a(v) > b(v), 1, 0)
                        Case Else : Return Function(v) If(a(v) = b(v), 1, 0)
                    End Select
                End If
            Next
            Return a
        End Function

        ''' <summary>
        ''' sum := product { ("+" | "-") product }
        ''' </summary>
        Private Function ParseSum(ByVal s As String, ByRef pos As Integer, ByVal used As Boolean()) As Func(Of Double(), Double)
            Dim a As Func(Of Double(), Double) = ParseProduct(s, pos, used)
            Do
                Dim left As Func(Of Double(), Double) = a
                If Accept(s, pos, "+") Then
                    Dim b As Func(Of Double(), Double) = ParseProduct(s, pos, used)
                    a = Function(v) left(v) + b(v)
                ElseIf Accept(s, pos, "-") Then
                    Dim b As Func(Of Double(), Double) = ParseProduct(s, pos, used)
                    a = Function(v) left(v) - b(v)
                Else
                    Return a
                End If
            Loop
        End Function

        ''' <summary>
        ''' product := unary { ("*" | "/") unary }
        ''' </summary>
        Private Function ParseProduct(ByVal s As String, ByRef pos As Integer, ByVal used As Boolean()) As Func(Of Double(), Double)
            Dim a As Func(Of Double(), Double) = ParseUnary(s, pos, used)
            Do
                Dim left As Func(Of Double(), Double) = a
                If Accept(s, pos, "*") Then
                    Dim b As Func(Of Double(), Double) = ParseUnary(s, pos, used)
                    a = Function(v) left(v) * b(v)
                ElseIf Accept(s, pos, "/") Then
                    Dim b As Func(Of Double(), Double) = ParseUnary(s, pos, used)
                    a = Function(v) left(v) / b(v)
                Else
                    Return a
                End If
            Loop
        End Function

        ''' <summary>
        ''' unary := "-" unary | primary [ "^" unary ]
        ''' </summary>
        Private Function ParseUnary(ByVal s As String, ByRef pos As Integer, ByVal used As Boolean()) As Func(Of Double(), Double)
            If Accept(s, pos, "-") Then
                Dim a As Func(Of Double(), Double) = ParseUnary(s, pos, used)
                Return Function(v) -a(v)
            End If
            Dim p As Func(Of Double(), Double) = ParsePrimary(s, pos, used)
            If Accept(s, pos, "^") Then
                Dim e As Func(Of Double(), Double) = ParseUnary(s, pos, used)
                Return Function(v) Math.Pow(p(v), e(v))
            End If
            Return p
        End Function

        ''' <summary>
        ''' primary := number | A | B | C | D | function "(" comparison ")" | "(" comparison ")"
        ''' </summary>
        Private Function ParsePrimary(ByVal s As String, ByRef pos As Integer, ByVal used As Boolean()) As Func(Of Double(), Double)
            SkipSpaces(s, pos)
            If Accept(s, pos, "(") Then
                Dim inner As Func(Of Double(), Double) = ParseComparison(s, pos, used)
                If Not Accept(s, pos, ")") Then Throw New FormatException()
                Return inner
            End If
            Dim start As Integer = pos
            If pos < s.Length AndAlso (Char.IsDigit(s(pos)) OrElse s(pos) = "."c) Then
                While pos < s.Length AndAlso (Char.IsDigit(s(pos)) OrElse s(pos) = "."c)
                    pos += 1
                End While
                Dim d As Double = Double.Parse(s.Substring(start, pos - start), Globalization.CultureInfo.InvariantCulture)
                Return Function(v) d
            End If
            While pos < s.Length AndAlso Char.IsLetterOrDigit(s(pos))
                pos += 1
            End While
            Dim name As String = s.Substring(start, pos - start).ToLowerInvariant()
            If name.Length = 1 AndAlso name >= "a" AndAlso name <= "d" Then
                Dim k As Integer = AscW(name(0)) - AscW("a"c)
                used(k) = True
                Return Function(v) v(k)
            End If
            Dim fn As Func(Of Double, Double)
            Select Case name
                Case "abs" : fn = AddressOf Math.Abs
                Case "sqrt" : fn = AddressOf Math.Sqrt
                Case "exp" : fn = AddressOf Math.Exp
                Case "log" : fn = Function(x) Math.Log(x)
                Case "log10" : fn = AddressOf Math.Log10
                Case "sin" : fn = AddressOf Math.Sin
                Case "cos" : fn = AddressOf Math.Cos
                Case "tan" : fn = AddressOf Math.Tan
                Case Else : Throw New FormatException()
            End Select
            If Not Accept(s, pos, "(") Then Throw New FormatException()
            Dim arg As Func(Of Double(), Double) = ParseComparison(s, pos, used)
            If Not Accept(s, pos, ")") Then Throw New FormatException()
            Return Function(v) fn(arg(v))
        End Function
    End Module
End Namespace
