' Loads the login data (database, user, password and client number) once in the constructor and
' exposes it through four read-only accessor functions. ReadINILogin finds an install folder
' through the 64-bit registry view and reads a fixed-layout INI file from its Shared subfolder. It
' passes the encoded password line through DecodeString, which uses GetOfIndex and VirtPos to undo
' a per-character shift by a repeating key.
Imports Microsoft.Win32
Imports System.IO

Public Class cLogin

    Private sDatenbank As String
    Private sBenutzer As String
    Private sPasswort As String
    Private iMandant As Integer

    Public Sub New()
        ' Debugging is fixed to False, so the fixed values below are never used and the INI branch
        ' always runs.
        Dim Debugging As Boolean = False

        Try
            If Debugging = True Then

                sDatenbank = "OLDemo71Shopware"
                sBenutzer = "Sage"
                sPasswort = ""
                iMandant = 123
            Else
                ' The fields are passed ByRef, so ReadINILogin writes straight into them.
                Call ReadINILogin(sDatenbank, sBenutzer, sPasswort, iMandant)
            End If
        Catch ex As Exception
            ' Reached when the registry lookup fails, for example when the subkey is missing and
            ' subKey is Nothing; every field is then reset to empty or zero.
            sDatenbank = ""
            sBenutzer = ""
            sPasswort = ""
            iMandant = 0
        End Try

    End Sub

    Private Sub ReadINILogin(ByRef sDatenbank As String, ByRef sBenutzer As String, ByRef sPasswort As String, ByRef iMandant As Integer)

        Dim strRegPath As String
        Dim strIniPath As String
        Dim key As RegistryKey
        Dim subKey As RegistryKey
        Dim strEncrypted As String

        strRegPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\5E4E189CDCA78B14FA3C944AF2EDE748\InstallProperties\"
        ' The registry steps sit outside the Try below, so their errors reach the constructor's
        ' handler instead of being swallowed here.
        key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
        subKey = key.OpenSubKey(strRegPath)
        strIniPath = subKey.GetValue("InstallLocation") & "Shared\ShopwareServiceLogin.ini"

        Try
            Using sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(strIniPath)
                Dim strLine As String
                Dim strLine2 As String

                ' The first two lines are read and discarded; lines three to six hold database,
                ' user, encoded password and client number in that order.
                strLine = sr.ReadLine()
                strLine2 = sr.ReadLine()
                sDatenbank = sr.ReadLine()
                sBenutzer = sr.ReadLine()
                sPasswort = DecodeString(sr.ReadLine(), "meltedor")
                ' The line is converted implicitly to Integer; a non-numeric line throws, and the
                ' empty handler below keeps the fields already read.
                iMandant = sr.ReadLine()
                sr.Close()
            End Using

        Catch ex As Exception

        End Try

    End Sub

    Public Function Datenbank() As String
        Datenbank = sDatenbank
    End Function

    Public Function Benutzer() As String
        Benutzer = sBenutzer
    End Function

    Public Function Passwort() As String
        Passwort = sPasswort
    End Function

    Public Function Mandant() As Integer
        Mandant = iMandant
    End Function

    Private Function DecodeString(strToDecode As String, strPassword As String) As String

        Dim arrKey() As Integer
        ' zählt die Anzahl der Schlüssel
        Dim i As Long
        Dim arrToDecode() As Integer
        Dim arrResult() As Integer

        ReDim arrKey(Len(strPassword))
        ReDim arrToDecode(Len(strToDecode))

        ' arrKey(i) gets the character code of the key's i-th character, because Right with length
        ' Len - i + 1 starts at position i; index 0 stays unused.
        For i = 1 To UBound(arrKey)
            arrKey(i) = Asc(Right(strPassword, Len(strPassword) - i + 1))
        Next i

        ' Each input character code has the key code at the same cyclic position subtracted; with
        ' no input characters the loop never runs and the result stays Nothing.
        For i = 1 To Len(strToDecode)
            DecodeString = DecodeString & Chr(GetOfIndex(Asc(Right(strToDecode, Len(strToDecode) - i + 1)), VirtPos(i, arrKey)))
        Next i
    End Function

    Private Function GetOfIndex(i As Integer, j As Integer) As Integer
        ' Results below zero wrap by adding 255, so 50 minus 60 gives 245.
        If i - j < 0 Then
            GetOfIndex = i - j + 255
        Else
            GetOfIndex = i - j
        End If
    End Function

    Private Function VirtPos(i As Long, a() As Integer) As Integer
        ' Positions past the key length wrap around: with an 8-character key, position 10 becomes
        ' VirtPos(2) and returns a(2).
        If i > UBound(a) Then
            VirtPos = VirtPos(i - UBound(a), a)
        Else
            VirtPos = a(i)
        End If
    End Function

End Class
