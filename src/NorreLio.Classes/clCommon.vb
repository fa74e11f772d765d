Imports System.Data.SqlClient

''' <summary>
''' The company database's version and release, read from the single row of tblVersion that the
''' integration's Common reads too.
''' </summary>
Public Class clCommon

    ''' <summary>
    ''' Stored in tblVersion.intRelease.
    ''' </summary>
    Public Enum ReleaseVersions
        Main_Release = 0
        Update_2 = 1
    End Enum

    Private m_Release As ReleaseVersions
    Private m_Version As Integer

    Public Sub New(ByVal TRANS As SqlTransaction, ByVal cn As SqlConnection)

        Dim cmd As New SqlCommand("SELECT intVersion, intRelease FROM tblVersion", cn, TRANS)
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        Try
            If dr.Read() Then
                m_Version = dr.GetInt32(0)
                m_Release = dr.GetInt32(1)
            End If
        Finally
            dr.Close()
        End Try

    End Sub

    Public ReadOnly Property Release() As ReleaseVersions
        Get
            Return m_Release
        End Get
    End Property

    Public ReadOnly Property Version() As Integer
        Get
            Return m_Version
        End Get
    End Property

End Class
