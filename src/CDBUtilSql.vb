' Opens SQL Server connections and runs statements and queries over them. The constructor builds a
' default connection string from the DBServer and DBName app settings and also sets a fixed remote
' string. The EstablishConnection overloads return an already opened SqlConnection, built either
' from those strings or from a server name passed in. Callers pass that connection, and optionally
' a transaction begun on it, to sqlExecute, sqlRetrive or List, then close it with
' CloseConnection.
Imports System.Data.SqlClient

Public Class CDBUtilSql
    'Declare Variables
    Private m_cnnstr As String
    Private m_UserName As String
    Private m_Password As String
    ''' <summary>
    ''' Every EstablishConnection overload with a server-name argument uses this string instead of
    ''' its arguments when that server name is empty.
    ''' </summary>
    Public ConnectionStringRemote As String
    Sub New()
        ' AppSettings gives Nothing for a missing key, and concatenation treats that as an empty
        ' string, so a missing setting leaves that part of the string blank.
        Me.ConnectionString = "Uid=DB_USER;Pwd=DB_PASSWORD;SERVER=" & System.Configuration.ConfigurationSettings.AppSettings("DBServer") & ";Database=" & System.Configuration.ConfigurationSettings.AppSettings("DBName")
        Me.ConnectionStringRemote = "Uid=DB_USER;Pwd=DB_PASSWORD;SERVER=192.168.0.1;DATABASE=posremote"
    End Sub
    Public Property ConnectionString() As String
        Get
            Return m_cnnstr
        End Get
        Set(ByVal Value As String)
            m_cnnstr = Value
        End Set
    End Property
    Public Property UUserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
    Public Property UPassword() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    ''' <summary>
    ''' Opens on ConnectionString as it stands now; Open throws if the server can't be reached, and
    ''' the caller owns the returned connection.
    ''' </summary>
    Public Function EstablishConnection() As SqlConnection

        Dim DBcnn As SqlConnection
        DBcnn = New SqlConnection(Me.ConnectionString)
        DBcnn.Open()
        EstablishConnection = DBcnn
    End Function
    Public Function EstablishConnection(ByVal CnnString As String) As SqlConnection

        Dim strConstring As String
        Dim DBcnn As SqlConnection
        ' An empty server name connects with ConnectionStringRemote; otherwise the database is
        ' always posdb.
        If CnnString = "" Then
            DBcnn = New SqlConnection(Me.ConnectionStringRemote)
        Else
            strConstring = "server=" & CnnString & ";database=posdb" & ";Uid=DB_USER;Pwd=DB_PASSWORD;"
            DBcnn = New SqlConnection(strConstring)
        End If
        DBcnn.Open()
        EstablishConnection = DBcnn
    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String) As SqlConnection

        Dim strConstring As String
        Dim DBcnn As SqlConnection
        ' As in the one-argument overload, DBName is only read when a server name is given.
        If CnnString = "" Then
            DBcnn = New SqlConnection(Me.ConnectionStringRemote)
        Else
            strConstring = "server=" & CnnString & ";database=" & DBName & ";Uid=DB_USER;Pwd=DB_PASSWORD;"
            DBcnn = New SqlConnection(strConstring)
        End If
        DBcnn.Open()
        EstablishConnection = DBcnn
    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String, ByVal Trust As Boolean) As SqlConnection

        Dim strConstring As String
        Dim DBcnn As SqlConnection
        If CnnString = "" Then
            DBcnn = New SqlConnection(Me.ConnectionStringRemote)
        Else
            ' When Trust is True, the user and password are dropped and the connection uses
            ' Windows integrated authentication under the process's identity.
            If Trust = False Then
                strConstring = "server=" & CnnString & ";database=" & DBName & ";Uid=DB_USER;Pwd=DB_PASSWORD;"
            Else
                strConstring = "server=" & CnnString & ";database=" & DBName & ";Trusted_Connection=yes;"
            End If

            DBcnn = New SqlConnection(strConstring)
        End If
        DBcnn.Open()
        EstablishConnection = DBcnn
    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String, ByVal UID As String, ByVal Password As String) As SqlConnection

        Dim strConstring As String
        Dim DBcnn As SqlConnection
        ' The caller's login replaces the fixed one only when a server name is given.
        If CnnString = "" Then
            DBcnn = New SqlConnection(Me.ConnectionStringRemote)
        Else
            strConstring = "server=" & CnnString & ";database=" & DBName & ";Uid=" & UID & ";Pwd=" & Password & ";"
            DBcnn = New SqlConnection(strConstring)
        End If
        DBcnn.Open()
        EstablishConnection = DBcnn
    End Function
    ''' <summary>
    ''' With pooling on, Close hands the connection back to the pool rather than ending the session.
    ''' </summary>
    Public Sub CloseConnection(ByVal cnn As SqlConnection)
        cnn.Close()
        cnn = Nothing
    End Sub
    ''' <summary>
    ''' Returns the row count when it is positive, and Nothing otherwise. For an Integer, Nothing is
    ''' 0, so a count of -1, as for statements that report no rows, also comes back as 0.
    ''' </summary>
    Public Function sqlExecute(ByVal query As String, ByVal cnn As SqlConnection) As Integer

        Dim nResult As Integer
        Dim cmd As New SqlCommand(query, cnn)
        ' A timeout of 0 lets the command run with no time limit.
        cmd.CommandTimeout = 0
        nResult = cmd.ExecuteNonQuery()
        If nResult > 0 Then
            Return nResult
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Works like the two-argument form, but the command is enlisted in objTransaction, which must
    ''' belong to objConnection.
    ''' </summary>
    Public Function sqlExecute(ByVal SqlStatement As String, ByVal objConnection As SqlConnection, ByVal objTransaction As SqlTransaction) As Integer

        Dim nResult As Integer
        Dim cmd As New SqlCommand(SqlStatement, objConnection, objTransaction)
        cmd.CommandTimeout = 0
        nResult = cmd.ExecuteNonQuery()
        If nResult > 0 Then
            Return nResult
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns an open reader that the caller must close; unlike the other methods, this command
    ''' keeps the default timeout.
    ''' </summary>
    Public Function sqlRetrive(ByVal query As String, ByVal cnn As SqlConnection) As SqlDataReader

        Dim cmd As New SqlCommand(query, cnn)
        Return cmd.ExecuteReader()
    End Function

    ''' <summary>
    ''' Fill opens and closes the connection itself only if it was closed; a connection from
    ''' EstablishConnection is already open and stays open.
    ''' </summary>
    Public Function List(ByVal query As String, ByVal objCnn As SqlConnection) As DataTable

        Dim t As New DataTable
        Dim da As SqlDataAdapter
        da = New SqlDataAdapter(query, objCnn)
        da.SelectCommand.CommandTimeout = 0
        da.Fill(t)
        Return t

    End Function
    Public Function List(ByVal query As String, ByVal objCnn As SqlConnection, ByVal objTransaction As SqlTransaction) As DataTable

        Dim t As New DataTable
        Dim sc As SqlCommand
        ' SqlClient requires the command to carry the transaction whenever one is pending on
        ' objCnn, so reads inside a transaction need this overload.
        sc = New SqlCommand(query, objCnn, objTransaction)
        Dim da As SqlDataAdapter = New SqlDataAdapter(sc)
        da.SelectCommand.CommandTimeout = 0
        da.Fill(t)
        Return t

    End Function

End Class
