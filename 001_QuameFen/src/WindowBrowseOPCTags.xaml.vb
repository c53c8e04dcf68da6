' Window class that keeps OPC tag browsing state in fields and supplies a per-instance identifier,
' created lazily from random bytes and reused for the window's lifetime.
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Public Class WindowBrowseOPCTags

    Dim itemforList As ListViewItem
    Dim EnableBrowseSelection As Boolean
    Dim mOPCWCF As IOPCWCF
    Dim mLastUsedOPCWCF As IOPCWCF
    Dim m_EnableRemoting As Boolean
    Dim m_LastUsedEnableRemoting As Boolean
    Private EnableOPCCalls As Boolean
    Dim m_GetPropertiesForOPCItemReady As Boolean = False
    Dim m_LastNodeNameForOPCItems As String
    Dim m_LastServerNameForOPCItems As String

    Friend LastEUTypeIsEnum As Boolean = False
    Friend LastEUInfoSet As Boolean = False
    Friend LastEUInfoStrings() As String

    Dim m_LastSelectedWelreZoVersion As Integer = 0

    Dim m_InstanceGUIDFromForm As String = ""

    ''' <summary>
    ''' Generates the identifier on the first call and caches it in m_InstanceGUIDFromForm, so every
    ''' later call returns the same string.
    ''' </summary>
    Private Function LocalInstanceGUID() As String
        If m_InstanceGUIDFromForm = "" Then

            Dim rnd = New Security.Cryptography.RNGCryptoServiceProvider
            ' Sixteen bytes, the exact length the Guid byte-array constructor requires.
            Dim randomBytes = New Byte(15) {}
            rnd.GetBytes(randomBytes)

            Dim guid0 As Guid = New Guid(randomBytes)

            m_InstanceGUIDFromForm = guid0.ToString

        End If

        LocalInstanceGUID = m_InstanceGUIDFromForm


    End Function


End Class
