' Holds a byte sequence as a string of hex digits, two per byte, and supports cutting bytes off
' the front, copying a prefix, joining another instance at either end, and converting to and from
' a Long. Each write through Value is checked by IsValidHexString, and an invalid string is
' dropped silently. ExtractHex and ExtractGetSubHex consume the stored text, while GetSubHex only
' copies it.
Imports System.Globalization

Public Class CHexString
    Private m_sValue As String

    Public Sub New()
        MyBase.New()
        m_sValue = ""
    End Sub

    Public Sub New(ByVal aNewValue As String)
        Me.New()
        Me.Value = aNewValue
    End Sub

    Public Property Value() As String
        Get
            Return m_sValue
        End Get
        Set(ByVal aNewValue As String)
            ' A rejected value leaves the old contents in place, so the caller cannot tell from
            ' the assignment alone whether it took effect.
            If IsValidHexString(aNewValue) Then
                m_sValue = aNewValue
            End If
        End Set
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            ' Counts bytes, not characters: "0A1B" gives 2.
            Return Value.Length \ 2
        End Get
    End Property

    Public Function ExtractHex(ByVal aByteLen As Integer, Optional ByRef aHexStr As CHexString = Nothing) As Boolean
        ' If too few bytes remain, the method returns False and changes nothing. Otherwise the
        ' first aByteLen bytes move into aHexStr, which is created when none is passed.
        If Length < aByteLen Then Return False

        If aHexStr Is Nothing Then aHexStr = New CHexString
        aHexStr.Value = m_sValue.Substring(0, aByteLen * 2)
        m_sValue = m_sValue.Remove(0, aByteLen * 2)

        Return True
    End Function

    Public Function GetSubHex(ByVal aByteLen As Integer) As CHexString
        If Length < aByteLen Then Return Nothing

        Return New CHexString(m_sValue.Substring(0, aByteLen * 2))
    End Function

    Public Function ExtractGetSubHex(ByVal aByteLen As Integer) As CHexString
        If Length < aByteLen Then Return Nothing

        Dim sTmp As String = m_sValue.Substring(0, aByteLen * 2)
        m_sValue = m_sValue.Remove(0, aByteLen * 2)
        Return New CHexString(sTmp)
    End Function

    Public Function Attach(ByVal aHexStr As CHexString, _
                           ByVal bAtTheBeginning As Boolean) As Boolean
        If IsNothing(aHexStr) Then Return False

        If bAtTheBeginning Then
            m_sValue = aHexStr.Value & m_sValue
        Else
            m_sValue &= aHexStr.Value
        End If
        Return True
    End Function

    Public Function ConvertToNumber(ByRef aNumber As Long) As Boolean
        ' Eight bytes give sixteen digits, which Long.Parse reads as two's complement, so
        ' "FFFFFFFFFFFFFFFF" yields -1.
        If Length <= 0 Or Length > 8 Then Return False

        aNumber = Long.Parse(Value, NumberStyles.HexNumber)
        Return True
    End Function

    Public Function ConvertFromNumber(ByVal aNumber As Long, _
                                      Optional ByVal aByteLen As Integer = 0) As Boolean
        Dim sTmp As String = Hex$(aNumber)

        If aByteLen > 0 Then
            If sTmp.Length > aByteLen * 2 Then Return False

            sTmp = sTmp.PadLeft(aByteLen * 2, "0"c)
        Else
            ' Keeps whole bytes: 10 gives "A", which is stored as "0A". With aByteLen 2 it would
            ' be "000A".
            If sTmp.Length Mod 2 Then sTmp = sTmp.Insert(0, "0")
        End If

        Value = sTmp
        Return True
    End Function

    Public Shared Function IsValidHexString(ByVal aStr As String, _
                                            Optional ByVal aByteLen As Integer = 0) As Boolean
        If IsNothing(aStr) Then Return False
        If aStr.Length Mod 2 Then Return False
        If aByteLen > 0 AndAlso aStr.Length \ 2 <> aByteLen Then Return False

        Try
            ' Each pair must parse as a byte. An empty string skips the loop and counts as valid.
            While aStr.Length > 0
                Dim sTmp As String = aStr.Substring(0, 2)
                aStr = aStr.Remove(0, 2)
                Byte.Parse(sTmp, NumberStyles.AllowHexSpecifier)
            End While
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
