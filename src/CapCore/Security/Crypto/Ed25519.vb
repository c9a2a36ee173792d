Option Strict Off
Option Explicit On

Imports System
Imports System.Numerics
Imports System.Security.Cryptography

Namespace CapCore.Security.Crypto
''' <summary>
''' Ed25519 signature VERIFICATION per RFC 8032. Verification-only.
''' 
''' Verification logic:
'''   1. Split 64-byte signature into R (first 32 bytes, compressed point) and
'''      S (next 32 bytes, little-endian scalar).
'''   2. Decode R and publicKey into affine Edwards coordinates (x, y).
'''   3. SHA-512(R || A || M) as the scalar h.
'''   4. Check [s]B == R + [h]A.
''' 
''' Field/group math in BigInteger — not constant-time, but this is not
''' signing and the inputs are public — never secret material during
''' verification.
''' </summary>
Friend NotInheritable Class Ed25519

    Private Sub New()
    End Sub

    ' -----------------------------------------------------------------------
    '  Curve constants — ed25519 in Edwards form (-x² + y² = 1 + d·x²·y²).
    ' -----------------------------------------------------------------------
    Private Shared ReadOnly Q As BigInteger      = (BigInteger.One << 255) - 19
    Private Shared ReadOnly D As BigInteger      = Modp(BigInteger.MinusOne * 121665 * Inv(CType(121666, BigInteger)))
    Private Shared ReadOnly Isqrt As BigInteger  = BigInteger.ModPow(2, (Q - 1) >> 2, Q)
    Private Shared ReadOnly ByVal_ As BigInteger = Modp(CType(4, BigInteger) * Inv(CType(5, BigInteger)))
    Private Shared ReadOnly BxVal As BigInteger  = XRecover(ByVal_)
    Private Shared ReadOnly BasePoint As New Point(BxVal, ByVal_)

    Private Structure Point
        Public X As BigInteger
        Public Y As BigInteger

        Public Sub New(ax As BigInteger, ay As BigInteger)
            X = ax : Y = ay
        End Sub
    End Structure

    ' -----------------------------------------------------------------------
    '  Public API — returns true iff signature is valid for (message, publicKey).
    ' -----------------------------------------------------------------------
    Public Shared Function Verify(signature As Byte(), message As Byte(), publicKey As Byte()) As Boolean
        Try
            If signature Is Nothing OrElse signature.Length <> 64 Then Return False
            If publicKey Is Nothing OrElse publicKey.Length <> 32 Then Return False
            If message Is Nothing Then message = Array.Empty(Of Byte)()

            Dim Rbytes(31) As Byte
            Array.Copy(signature, 0, Rbytes, 0, 32)
            Dim Sbytes(31) As Byte
            Array.Copy(signature, 32, Sbytes, 0, 32)

            Dim R = DecodePoint(Rbytes)
            If Not R.HasValue Then Return False
            Dim A = DecodePoint(publicKey)
            If Not A.HasValue Then Return False

            Dim S As BigInteger = ToBigIntLE(Sbytes)

            ' h = SHA512(R || A || M)
            Dim input(64 + message.Length - 1) As Byte
            Array.Copy(Rbytes, 0, input, 0, 32)
            Array.Copy(publicKey, 0, input, 32, 32)
            If message.Length > 0 Then Array.Copy(message, 0, input, 64, message.Length)

            Dim hashBytes() As Byte
            Using sha As SHA512 = SHA512.Create()
                hashBytes = sha.ComputeHash(input)
            End Using
            Dim h As BigInteger = ToBigIntLE(hashBytes)

            ' Check [S]B == R + [h]A
            Dim sb = ScalarMult(BasePoint, S)
            Dim ha = ScalarMult(A.Value, h)
            Dim rha = Edwards(R.Value, ha)

            Return sb.X = rha.X AndAlso sb.Y = rha.Y
        Catch
            Return False
        End Try
    End Function

    ' -----------------------------------------------------------------------
    '  Field / group math
    ' -----------------------------------------------------------------------
    Private Shared Function Modp(x As BigInteger) As BigInteger
        Dim r = x Mod Q
        If r.Sign < 0 Then r += Q
        Return r
    End Function

    Private Shared Function Inv(x As BigInteger) As BigInteger
        Return BigInteger.ModPow(Modp(x), Q - 2, Q)
    End Function

    Private Shared Function XRecover(y As BigInteger) As BigInteger
        Dim yy = Modp(y * y)
        Dim xx = Modp((yy - 1) * Inv(Modp(D * yy + 1)))
        Dim x As BigInteger = BigInteger.ModPow(xx, (Q + 3) >> 3, Q)
        If Modp(x * x - xx) <> 0 Then x = Modp(x * Isqrt)
        If Not x.IsEven Then x = Q - x
        Return x
    End Function

    Private Shared Function Edwards(p1 As Point, p2 As Point) As Point
        Dim x1 = p1.X : Dim y1 = p1.Y
        Dim x2 = p2.X : Dim y2 = p2.Y
        Dim xyd = Modp(D * x1 * x2 * y1 * y2)
        Dim x3 = Modp((x1 * y2 + x2 * y1) * Inv(Modp(1 + xyd)))
        Dim y3 = Modp((y1 * y2 + x1 * x2) * Inv(Modp(1 - xyd)))
        Return New Point(x3, y3)
    End Function

    Private Shared Function ScalarMult(p As Point, e As BigInteger) As Point
        Dim q0 As New Point(BigInteger.Zero, BigInteger.One)
        Dim q1 = p
        Dim k = e
        While k > 0
            If Not k.IsEven Then q0 = Edwards(q0, q1)
            q1 = Edwards(q1, q1)
            k = k >> 1
        End While
        Return q0
    End Function

    Private Shared Function ToBigIntLE(b As Byte()) As BigInteger
        ' BigInteger's ctor takes little-endian, but interprets leading sign bit
        ' as sign — append a zero byte to guarantee non-negative.
        Dim buf(b.Length) As Byte
        Array.Copy(b, buf, b.Length)
        Return New BigInteger(buf)
    End Function

    Private Shared Function DecodePoint(s As Byte()) As Point?
        Dim y As BigInteger = ToBigIntLE(s) And ((BigInteger.One << 255) - 1)
        Dim sign As Integer = (s(31) >> 7) And 1
        Dim x As BigInteger = XRecover(y)
        If CInt(x And BigInteger.One) <> sign Then
            x = Q - x
        End If
        Dim p As New Point(Modp(x), Modp(y))
        If Not IsOnCurve(p) Then Return Nothing
        Return p
    End Function

    Private Shared Function IsOnCurve(p As Point) As Boolean
        Dim xx = Modp(p.X * p.X)
        Dim yy = Modp(p.Y * p.Y)
        Return Modp(yy - xx - 1 - Modp(D * xx * yy)) = 0
    End Function

End Class
End Namespace
