' Text for an EAN-13 barcode font: digits of the left half as A-J (odd parity) or K-T (even parity),
' digits of the right half as a-j, '*' for the centre guard and '+' for the end guard.
Public Module GenBarcode

    ' Parity of the left six digits, selected by the first digit: "A" odd, "K" even.
    Private ReadOnly EAN13Parity() As String = {"AAAAAA", "AAKAKK", "AAKKAK", "AAKKKA", "KAAAKK", "KKAAAK", "KKKAAA", "KAKAKA", "KAKKAK", "KAKKKA"}
    Private ReadOnly AddOn2Parity() As String = {"AA", "AK", "KA", "KK"}
    Private ReadOnly AddOn5Parity() As String = {"KKAAA", "KAKAA", "KAAKA", "KAAAK", "AKKAA", "AAKKA", "AAAKK", "AKAKA", "AKAAK", "AAKAK"}

    Private Function IsDigits(ByVal code As String, ByVal length As Integer) As Boolean
        If code Is Nothing OrElse code.Length <> length Then Return False
        For Each c As Char In code
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    Private Function Encode(ByVal digit As Char, ByVal setStart As Char) As Char
        Return ChrW(AscW(setStart) + AscW(digit) - AscW("0"c))
    End Function

    Public Function EAN13(ByVal code As String) As String
        If Not IsDigits(code, 12) Then Return ""
        Dim sum As Integer = 0
        For i As Integer = 0 To 11
            sum += Val(code(i)) * If(i Mod 2 = 0, 1, 3)
        Next
        code = code & CStr((10 - sum Mod 10) Mod 10)
        Dim parity As String = EAN13Parity(Val(code(0)))
        Dim result As String = code(0)
        For i As Integer = 1 To 6
            result &= Encode(code(i), parity(i - 1))
        Next
        result &= "*"
        For i As Integer = 7 To 12
            result &= Encode(code(i), "a"c)
        Next
        Return result & "+"
    End Function

    Public Function barcodeAddOn(ByVal code As String) As String
        Dim parity As String
        If IsDigits(code, 2) Then
            parity = AddOn2Parity(CInt(code) Mod 4)
        ElseIf IsDigits(code, 5) Then
            Dim sum As Integer = 3 * (Val(code(0)) + Val(code(2)) + Val(code(4))) + 9 * (Val(code(1)) + Val(code(3)))
            parity = AddOn5Parity(sum Mod 10)
        Else
            Return ""
        End If
        Dim result As String = ""
        For i As Integer = 0 To code.Length - 1
            result &= Encode(code(i), parity(i))
        Next
        Return result
    End Function

End Module
