Imports System.Globalization
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Namespace Global.atscommon

    Public Class cCommon

        ''' <summary>
        ''' A named mutex, not owned on return, that every user of the machine may open and take.
        ''' </summary>
        Public Shared Function CreateNeutralMutex(ByVal name As String) As Mutex
            Dim everyone As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
            Dim security As New MutexSecurity
            security.AddAccessRule(New MutexAccessRule(everyone, MutexRights.FullControl, AccessControlType.Allow))
            Dim creatednew As Boolean
            Return New Mutex(False, name, creatednew, security)
        End Function

        ''' <summary>
        ''' A Jet SQL date literal: 20 May 2004 13:00 gives #05/20/2004 13:00:00#.
        ''' </summary>
        Public Shared Function JETDateTimeSQL(ByVal value As DateTime) As String
            Return value.ToString("\#MM\/dd\/yyyy HH\:mm\:ss\#", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
