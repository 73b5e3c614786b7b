Imports System.Data.SqlClient

Public Module Public_Var
    ''' <summary>
    ''' Nothing in the program sets this; while it is True every member menu answers
    ''' Expired_Message.
    ''' </summary>
    Public Expired As Boolean = False
    Public SDate As DateTime

    Public dsTBLNasabah As New DataSet
    Public dvTBLNasabah As DataView
    Public dsTBS_Nasabah As New DataSet
    Public dvTBS_Nasabah As DataView
    Public dtMopul_Pricelist As New DataTable

    Public strSQLPrepaidOP As String
    Public cmdPrepaidOP As SqlCommand
    Public daPrepaidOP As SqlDataAdapter
    Public dsPrepaidOP As New DataSet
    Public dtPrepaidOP As DataTable

    Public ReadOnly Property username As String
        Get
            Return My.Settings.TopupUser
        End Get
    End Property

    Public ReadOnly Property pass As String
        Get
            Return My.Settings.TopupKey
        End Get
    End Property

    Public ReadOnly Property URL As String
        Get
            Return My.Settings.TopupURL
        End Get
    End Property

    Public ReadOnly Property Kas As String
        Get
            Return My.Settings.Kas
        End Get
    End Property

    Public Class SQL_Conn
        ''' <summary>
        ''' A new connection on each call: callers never close it, and a reader may still be open
        ''' on the last one.
        ''' </summary>
        Public Shared Function Open() As SqlConnection
            Dim Conn As New SqlConnection(My.Settings.SQLConnection)
            Conn.Open()
            Return Conn
        End Function
    End Class

    Public Sub Load_TBLNasabah()
        dsTBLNasabah.Clear()
        Dim da As New SqlDataAdapter("SELECT * FROM TBLNasabah", SQL_Conn.Open)
        da.Fill(dsTBLNasabah)
    End Sub

    Public Sub Load_TBS_Nasabah()
        dsTBS_Nasabah.Clear()
        Dim da As New SqlDataAdapter("SELECT No_ID,No_Rek,Saldo FROM TBS_Nasabah_Q", SQL_Conn.Open)
        da.Fill(dsTBS_Nasabah)
    End Sub
End Module
