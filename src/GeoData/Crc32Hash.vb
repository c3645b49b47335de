' Computes CRC-32 through the HashAlgorithm interface. Initialize builds a 256-entry lookup table
' from the polynomial and sets the running value to all ones. HashCore folds bytes in through that
' table, and HashFinal returns the inverted value as four bytes in BitConverter order. The
' polynomial constructor leaves the table unbuilt, so Initialize must run before any data is
' hashed.
Namespace GeoData
    Partial Friend Class Crc32Hash
        Inherits System.Security.Cryptography.HashAlgorithm

        ''' <summary>
        ''' The reflected form of the standard CRC-32 polynomial.
        ''' </summary>
        Const _kDefaultPolynomial As Integer = &HEDB88320

        ' CRC table
        Private _table() As Integer

        Private _seed As Integer
        Private _hash As Integer

        Friend Sub New()
            _seed = &HFFFFFFFF
            HashSizeValue = 32
            _hash = _kDefaultPolynomial
            Initialize()
        End Sub

        Friend Sub New(dwPoly As Integer)
            _seed = &HFFFFFFFF
            _hash = dwPoly
        End Sub

        Protected Overrides Sub HashCore(array As Byte(), ibStart As Integer, cbSize As Integer)
            Dim i As Integer
            Dim j As Integer
            For i = 0 To cbSize - 1
                j = (_seed And &HFF) Xor array(i)
                ' Emulates an unsigned right shift by 8: clearing the low byte makes the division
                ' exact, and the final mask drops the sign bits, so &HFFFFFFFF becomes &H00FFFFFF.
                _seed = (_seed And &HFFFFFF00) \ 256 And &HFFFFFF
                _seed = _seed Xor _table(j)
            Next
        End Sub

        Protected Overrides Function HashFinal() As Byte()
            Dim hashBuffer = BitConverter.GetBytes(Not (_seed))
            Return hashBuffer
        End Function

        Public Overrides Sub Initialize()
            _seed = &HFFFFFFFF
            _table = InitializeTable(_hash)
        End Sub

        ''' <summary>
        ''' The 256 entries of the table for the reflected polynomial.
        ''' </summary>
        Private Shared Function InitializeTable(ByVal polynomial As Integer) As Integer()
            Dim table(255) As Integer
            For i As Integer = 0 To 255
                Dim entry As Integer = i
                For j As Integer = 0 To 7
                    If (entry And 1) = 1 Then
                        entry = ((entry And &HFFFFFFFE) \ 2 And &H7FFFFFFF) Xor polynomial
                    Else
                        entry = (entry And &HFFFFFFFE) \ 2 And &H7FFFFFFF
                    End If
                Next
                table(i) = entry
            Next
            Return table
        End Function
    End Class
End Namespace
