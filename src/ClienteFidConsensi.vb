Imports TPSqlServer.MSSqlServer

''' <summary>
''' Links a fidelity customer to a consent. Rows are read from the view and written through the
''' insert and update stored procedures.
''' </summary>
Public Class ClienteFidConsensi
    Inherits TPAnag.AnagBase

    Public Const TableName As String = "ClienteFidelity_Consensi"
    Public Const ViewName As String = "viewClienteFidelity_Consensi"

    Public Const TableField_ID As String = "IDConsensoClienteFid"
    Public Const TableField_IDClienteFid As String = "IDClienteFid"
    Public Const TableField_IDConsensoFid As String = "IDConsensoFid"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FLConsenso As String = "FLConsenso"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' ID is Long, unlike the Integer keys, and AddItem passes -1L for its output slot to match.
    ''' Data defaults to 1 Jan 1900 until a row is read.
    ''' </summary>
    Public Structure ClienteFidConsenso
        Public ID As Long
        Public IDClienteFid As Integer
        Public IDConsensoFid As Integer
        Public Consenso As Boolean
        Public Data As Date
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            IDClienteFid = -1
            IDConsensoFid = -1
            Consenso = False
            Data = New Date(1900, 1, 1)
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' The row is found by the customer and consent pair rather than by its own ID, and only the
    ''' first row read is used. With no match, the structure keeps its defaults, including ID -1.
    ''' </summary>
    Public Function GetItem(ByVal IDClienteFid As Integer, ByVal IDConsensoFid As Integer) As ClienteFidConsenso
        Dim ret As New ClienteFidConsenso

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", ViewName,
                                               TableField_IDClienteFid, IDClienteFid,
                                               TableField_IDConsensoFid, IDConsensoFid)

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Using rdr As SqlClient.SqlDataReader = objSQLSrv.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

            ret.SetDefault()
            If (rdr.Read()) Then
                ret.ID = rdr(TableField_ID)
                ret.IDClienteFid = rdr(TableField_IDClienteFid)
                ret.IDConsensoFid = rdr(TableField_IDConsensoFid)
                ' FLConsenso and Data are assigned without ToString, so the view must supply
                ' non-null values for them.
                ret.Consenso = rdr(TableField_FLConsenso)
                ret.Data = rdr(TableField_Data)
                ret.TimeStamp = rdr(TableField_TimeStampCol)
            End If

            rdr.Close()
        End Using

        Return ret
    End Function

    Public Sub AddItem(ByRef Item As ClienteFidConsenso)
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsClienteFidConsenso", "@TimeStampCol", "@IDConsensoClienteFid")

        objSPP.ParametersName = {"@IDClienteFid", "@IDConsensoFid", "@FLConsenso", "@Data",
                                 "@TimeStampCol", "@IDConsensoClienteFid"}
        ' The Boolean is sent as 1 or 0. The two trailing values fill the output slots, whose
        ' results become Item's new ID and row version after the call.
        objSPP.ParametersValue = {Item.IDClienteFid, Item.IDConsensoFid, If(Item.Consenso, 1, 0), Item.Data,
                                  Nothing, -1L}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.ID = objSPP.IDFieldValue
        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ClienteFidConsenso)
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdClienteFidConsenso", "@TimeStampCol", Nothing)

        ' The row is identified to the procedure by IDClienteFid and IDConsensoFid, not by
        ' Item.ID. Item.TimeStamp is sent as the original version and is replaced by the new one
        ' afterwards.
        objSPP.ParametersName = {"@IDClienteFid", "@IDConsensoFid", "@FLConsenso", "@Data",
                                 "@OriginalTimeStampCol", "@TimeStampCol"}
        objSPP.ParametersValue = {Item.IDClienteFid, Item.IDConsensoFid, If(Item.Consenso, 1, 0), Item.Data,
                                  Item.TimeStamp, Nothing}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub New(ByVal DBParams As DBParameters)
        ' Hands the table, view and key column names to the base class, with no code column.
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, String.Empty, Nothing)
    End Sub
End Class
