Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Ini
''' <summary>
''' Thin wrapper over the Win32 private profile functions for the single INI file named by path.
''' </summary>
Public Class IniFile

    Public path As String


    ''' <summary>
    ''' Ansi marshals strings in the system code page, so characters outside it may not survive a
    ''' write and read.
    ''' </summary>
    ' LPStr hands Nothing on as a null pointer, which the call reads as a deletion.
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" (<MarshalAs(UnmanagedType.LPStr)> ByVal section As String, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String, <MarshalAs(UnmanagedType.LPStr)> ByVal val As String, <MarshalAs(UnmanagedType.LPStr)> ByVal filePath As String) As Long
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" (ByVal section As String, ByVal key As String, ByVal def As String, ByVal retVal As StringBuilder, ByVal size As Integer, ByVal filePath As String) As Integer
    'Funzione banale che ti permette di settare la variables path che riceviamo come parametro

    Public Sub New(ByVal INIPath As String)
        path = INIPath

    End Sub
    'il metodo IniWriteValue ci permette di scrivere le stringhe in memoria nel file di INI
    Public Sub IniWriteValue(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        ' Passing Nothing as Key or Value deletes that key or the whole section, as the Win32 call
        ' defines.
        WritePrivateProfileString(Section, Key, Value, path)
    End Sub

    ' il metodo IniReadValue ci permette di leggere i valori salvati su file salvando il tutto in una stringa
    Public Function IniReadValue(ByVal Section As String, ByVal Key As String) As String

        ' The size of 255 includes the terminating null, so values longer than 254 characters come
        ' back truncated.
        Dim temp As New StringBuilder(255)

        ' A missing section or key yields the default "", so an empty result does not tell absent
        ' from empty.
        GetPrivateProfileString(Section, Key, "", temp, 255, path)

        Return temp.ToString()

    End Function

End Class

End Namespace
