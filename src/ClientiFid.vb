Imports System.Data.SqlClient
Imports TPAnag.AnagBase
Imports TPSqlServer.MSSqlServer

''' <summary>
''' Manages fidelity customers. GetItem reads from a view that adds descriptions, while AddItem,
''' UpdItem and DelItem go through stored procedures. CheckItem validates an item before saving and
''' can query the table for duplicate mobile numbers or e-mail addresses.
''' </summary>
Public Class ClientiFid
    Inherits TPAnag.AnagBase

    ''' <summary>
    ''' OK is 0 and each failure takes the next value, from 1 to 10. CheckItem returns only the
    ''' first failure it finds.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        NomeObbligatorio
        CognomeObbligatorio
        Telefono1NonCorretto
        Telefono2NonCorretto
        TelMobileNonCorretto
        TelMobileObbligatorio
        TelMobileNonUnivoco
        IndirizzoMailNonCorretto
        IndirizzoMailObbligatorio
        IndirizzoMailNonUnivoco
    End Enum

    Public Const TableName As String = "ClienteFidelity"
    Public Const ViewName As String = "viewClienteFidelity"

    Public Const TableField_ID As String = "IDClienteFid"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Nome As String = "Nome"
    Public Const TableField_Cognome As String = "Cognome"
    Public Const TableField_Indirizzo As String = "Indirizzo"
    Public Const TableField_Citta As String = "Citta"
    Public Const TableField_Prov As String = "Prov"
    Public Const TableField_CAP As String = "CAP"
    Public Const TableField_DataNascita As String = "DataNascita"
    Public Const TableField_CittaNascita As String = "CittaNascita"
    Public Const TableField_CodSesso As String = "CodSesso"
    Public Const TableField_CodProfessione As String = "CodProfessione"
    Public Const TableField_CodLivelloIstruzione As String = "CodLivelloIstruzione"
    Public Const TableField_CodStatoCivile As String = "CodStatoCivile"
    Public Const TableField_CodTitolo As String = "CodTitolo"
    Public Const TableField_Telefono1 As String = "Telefono1"
    Public Const TableField_Telefono2 As String = "Telefono2"
    Public Const TableField_TelMobile As String = "TelMobile"
    Public Const TableField_IndirizzoEMail As String = "IndirizzoEMail"
    Public Const TableField_DataInserimento As String = "DataInserimento"
    Public Const TableField_DataModifica As String = "DataModifica"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' These description columns are read only by GetItem from the view and are never sent to the
    ''' procedures.
    ''' </summary>
    Public Const TableField_DescrSesso As String = "DescrSesso"
    Public Const TableField_DescrProfessione As String = "DescrProfessione"
    Public Const TableField_DescrLivelloIstruzione As String = "DescrLivelloIstruzione"
    Public Const TableField_DescrStatoCivile As String = "DescrStatoCivile"
    Public Const TableField_DescrTitolo As String = "DescrTitolo"

    Public Const CaptionField_DescrTitolo As String = "Titolo"
    Public Const CaptionField_Nome As String = "Nome"
    Public Const CaptionField_Cognome As String = "Cognome"
    Public Const CaptionField_DataNascita As String = "Data Nascita"
    Public Const CaptionField_Citta As String = "Città"
    Public Const CaptionField_CAP As String = "C.A.P."
    Public Const CaptionField_IndirizzoEMail As String = "E-Mail"
    Public Const CaptionField_DescrSesso As String = "Sesso"
    Public Const CaptionField_Telefono1 As String = "Tel. 1"
    Public Const CaptionField_Telefono2 As String = "Tel. 2"
    Public Const CaptionField_TelMobile As String = "Tel. Mobile"
    Public Const CaptionField_Indirizzo As String = "Indirizzo"

    ''' <summary>
    ''' These code enums start at 1 and are stored by numeric value. AddItem and UpdItem send them
    ''' with ToString("D"), so Professione.Impiegato goes out as "3".
    ''' </summary>
    Public Enum Sesso As Short
        Maschio = 1
        Femmina = 2
    End Enum

    Public Enum Professione As Short
        NonDichiarata = 1
        Casalinga
        Impiegato
        Operaio
        Pensionato
        Imprenditore
        Dirigente
        Commercialista
        Autonomo
        Professionista
        Insegnante
        Studente
        Altro
    End Enum

    Public Enum LivelloIstruzione As Short
        NonDichiarato = 1
        ElementareMedia
        MediaSuperiore
        Laurea
    End Enum

    Public Enum StatoCivile As Short
        NonDichiarato = 1
        NubileCelibe
        Sposato
        Convivente
        SeparatoDivorziato
        Vedovo
    End Enum

    Public Enum Titolo As Short
        Sig = 1
        Sig_ra
        Sig_na
        Dott
        Avv
    End Enum

    ''' <summary>
    ''' ID and Codice are -1 until the item is stored. Codice is passed only by AddItem, so UpdItem
    ''' never changes it. DescrTitolo is filled only by GetItem.
    ''' </summary>
    Public Structure ClienteFid
        Public ID As Integer
        Public Codice As Integer
        Public Nome As String
        Public Cognome As String
        Public Indirizzo As String
        Public Citta As String
        Public Prov As String
        Public CAP As String
        Public DataNascita As Date
        Public CittaNascita As String
        Public CodSesso As ClientiFid.Sesso
        Public CodProfessione As ClientiFid.Professione
        Public CodLivelloIstruzione As ClientiFid.LivelloIstruzione
        Public CodStatoCivile As ClientiFid.StatoCivile
        Public CodTitolo As ClientiFid.Titolo
        Public Telefono1 As String
        Public Telefono2 As String
        Public TelMobile As String
        Public IndirizzoEMail As String
        Public Nota As String
        Public TimeStamp As Object

        Public DescrTitolo As String

        ''' <summary>
        ''' Gives each code its first enum member and DataNascita 1 Jan 1900, so a fresh item
        ''' already carries valid codes for AddItem.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = -1
            Nome = String.Empty
            Cognome = String.Empty
            Indirizzo = String.Empty
            Citta = String.Empty
            Prov = String.Empty
            CAP = String.Empty
            DataNascita = New Date(1900, 1, 1)
            CittaNascita = String.Empty
            CodSesso = Sesso.Maschio
            CodProfessione = Professione.NonDichiarata
            CodLivelloIstruzione = LivelloIstruzione.NonDichiarato
            CodStatoCivile = StatoCivile.NonDichiarato
            CodTitolo = Titolo.Sig
            Telefono1 = String.Empty
            Telefono2 = String.Empty
            TelMobile = String.Empty
            IndirizzoEMail = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
            DescrTitolo = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' Returns True when no other row has this address. ItemID -1 counts every row; any other ID
    ''' excludes that row, so an item being edited does not clash with itself. Null becomes an empty
    ''' string, and quotes are doubled before going into the literal. For example, customer 7
    ''' keeping its own address gives COUNT 0 and therefore True.
    ''' </summary>
    Private Function CheckUniqueEMail(ByVal EMail As String, ByVal ItemID As Integer) As Boolean
        Dim SQLQuery As String
        Dim SafeEMail As String = If(EMail, String.Empty).Replace("'", "''")

        If (ItemID = -1) Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = '{2}'", TableName, TableField_IndirizzoEMail, SafeEMail) ' nuovo
        Else
            SQLQuery = String.Format("Select COUNT(*) FROM {0} WHERE {1} <> {2} And {3} = '{4}'", TableName,
                                     TableField_ID, ItemID, TableField_IndirizzoEMail, SafeEMail) ' modifica
        End If

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Dim ret As Object = objSQLSrv.ExecuteScalar(SQLQuery, _DBConn)
        Return (CInt(ret) = 0)
    End Function

    ''' <summary>
    ''' Applies the same rule as CheckUniqueEMail, but to the mobile number column.
    ''' </summary>
    Private Function CheckUniqueTelMobile(ByVal TelMobile As String, ByVal ItemID As Integer) As Boolean
        Dim SQLQuery As String
        Dim SafeTelMobile As String = If(TelMobile, String.Empty).Replace("'", "''")

        If (ItemID = -1) Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = '{2}'", TableName, TableField_TelMobile, SafeTelMobile) ' nuovo
        Else
            SQLQuery = String.Format("Select COUNT(*) FROM {0} WHERE {1} <> {2} And {3} = '{4}'", TableName,
                                     TableField_ID, ItemID, TableField_TelMobile, SafeTelMobile) ' modifica
        End If

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Dim ret As Object = objSQLSrv.ExecuteScalar(SQLQuery, _DBConn)
        Return (CInt(ret) = 0)
    End Function

    Public Function GetItem(ByVal IDClienteFidelity As Integer) As ClienteFid
        Dim ret As New ClienteFid

        ' Reads the view rather than the table, so that DescrTitolo is available.
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDClienteFidelity)

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Using rdr As SqlDataReader = objSQLSrv.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

            ' Defaults are set first, so an unknown ID returns ID -1 with empty text.
            ret.SetDefault()

            If (rdr.Read()) Then
                ret.ID = rdr(TableField_ID)
                ret.Codice = rdr(TableField_Codice)
                ret.Nome = rdr(TableField_Nome).ToString()
                ret.Cognome = rdr(TableField_Cognome).ToString()
                ret.Indirizzo = rdr(TableField_Indirizzo).ToString
                ret.Citta = rdr(TableField_Citta).ToString
                ret.Prov = rdr(TableField_Prov).ToString
                ret.CAP = rdr(TableField_CAP).ToString
                ' Date and code columns are assigned directly and must hold values, and the Short
                ' codes convert to their enum types by value. Text columns go through ToString,
                ' which turns DBNull into an empty string.
                ret.DataNascita = rdr(TableField_DataNascita)
                ret.CittaNascita = rdr(TableField_CittaNascita).ToString
                ret.CodSesso = rdr(TableField_CodSesso)
                ret.CodProfessione = rdr(TableField_CodProfessione)
                ret.CodLivelloIstruzione = rdr(TableField_CodLivelloIstruzione)
                ret.CodStatoCivile = rdr(TableField_CodStatoCivile)
                ret.CodTitolo = rdr(TableField_CodTitolo)
                ret.Telefono1 = rdr(TableField_Telefono1).ToString
                ret.Telefono2 = rdr(TableField_Telefono2).ToString
                ret.TelMobile = rdr(TableField_TelMobile).ToString
                ret.IndirizzoEMail = rdr(TableField_IndirizzoEMail).ToString
                ret.Nota = rdr(TableField_Nota).ToString
                ret.DescrTitolo = rdr(TableField_DescrTitolo).ToString
                ret.TimeStamp = rdr(TableField_TimeStampCol)
            End If

            rdr.Close()
        End Using

        Return ret
    End Function

    Public Sub AddItem(ByRef Item As ClienteFid)
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsClienteFidelity", "@TimeStampCol",
                                                                          "@IDClienteFid")
        ' Names and values pair by position, so a new parameter must be added to both arrays at
        ' the same index. The last two slots are outputs, and their results are copied back into
        ' Item as its new ID and row version, which is why Item is ByRef.
        objSPP.ParametersName = {"@Codice", "@Nome", "@Cognome", "@Indirizzo", "@Citta", "@Prov", "@CAP", "@DataNascita",
                                 "@CittaNascita", "@CodSesso", "@CodProfessione", "@CodLivelloIstruzione",
                                 "@CodStatoCivile", "@CodTitolo", "@Telefono1", "@Telefono2", "@TelMobile",
                                 "@IndirizzoEMail", "@Nota", "@TimeStampCol", "@IDClienteFid"}
        objSPP.ParametersValue = {Item.Codice, Item.Nome, Item.Cognome, Item.Indirizzo, Item.Citta, Item.Prov,
                                  Item.CAP, Item.DataNascita, Item.CittaNascita, Item.CodSesso.ToString("D"),
                                  Item.CodProfessione.ToString("D"), Item.CodLivelloIstruzione.ToString("D"),
                                  Item.CodStatoCivile.ToString("D"), Item.CodTitolo.ToString("D"), Item.Telefono1,
                                  Item.Telefono2, Item.TelMobile, Item.IndirizzoEMail, Item.Nota, Nothing, -1}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.ID = objSPP.IDFieldValue
        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ClienteFid)
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdClienteFidelity", "@TimeStampCol", Nothing)
        ' Has the same layout as the insert but without Codice, and ends with Item.TimeStamp as
        ' the original version. The new version read back lets Item be updated again without
        ' reloading it.
        objSPP.ParametersName = {"@IDClienteFid", "@Nome", "@Cognome", "@Indirizzo", "@Citta", "@Prov", "@CAP",
                                 "@DataNascita", "@CittaNascita", "@CodSesso", "@CodProfessione",
                                 "@CodLivelloIstruzione", "@CodStatoCivile", "@CodTitolo", "@Telefono1", "@Telefono2",
                                 "@TelMobile", "@IndirizzoEMail", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}

        objSPP.ParametersValue = {Item.ID, Item.Nome, Item.Cognome, Item.Indirizzo, Item.Citta, Item.Prov, Item.CAP,
                                  Item.DataNascita, Item.CittaNascita, Item.CodSesso.ToString("D"),
                                  Item.CodProfessione.ToString("D"), Item.CodLivelloIstruzione.ToString("D"),
                                  Item.CodStatoCivile.ToString("D"), Item.CodTitolo.ToString("D"), Item.Telefono1,
                                  Item.Telefono2, Item.TelMobile, Item.IndirizzoEMail, Item.Nota, Item.TimeStamp,
                                  Nothing}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As ClienteFid)
        ' Item's ID and last-read TimeStamp are sent together, so Item should come from GetItem,
        ' AddItem or UpdItem.
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelClienteFidelity", Nothing, Nothing) With {
            .ParametersName = {"@IDClienteFid", "@TimeStampCol"},
            .ParametersValue = {Item.ID, Item.TimeStamp}
        }

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned: an empty Nome together with a
    ''' bad e-mail gives NomeObbligatorio. Uniqueness queries run only when their flag is set and
    ''' the format check has passed. Item.ID decides whether the item counts as new (-1) or as an
    ''' edit.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ClienteFid, Optional ByVal EMailObbligatoria As Boolean = False, Optional ByVal EMailUnivoca As Boolean = False, Optional ByVal NumTelMobileObbligatorio As Boolean = False, Optional ByVal NumTelMobileUnivoco As Boolean = False) As CheckItemResult

        ' Names made only of spaces fail as well.
        If String.IsNullOrWhiteSpace(Item.Nome) Then Return CheckItemResult.NomeObbligatorio
        If String.IsNullOrWhiteSpace(Item.Cognome) Then Return CheckItemResult.CognomeObbligatorio

        If Not TPCommon.Stringhe.ISNumTelOK(Item.Telefono1) Then Return CheckItemResult.Telefono1NonCorretto

        If Not TPCommon.Stringhe.ISNumTelOK(Item.Telefono2) Then Return CheckItemResult.Telefono2NonCorretto

        ' The required test looks only for null or empty, so a value made of spaces passes here
        ' and is left to the format check that follows.
        If NumTelMobileObbligatorio AndAlso String.IsNullOrEmpty(Item.TelMobile) Then
            Return CheckItemResult.TelMobileObbligatorio
        End If
        If Not TPCommon.Stringhe.ISNumTelOK(Item.TelMobile) Then Return CheckItemResult.TelMobileNonCorretto
        If NumTelMobileUnivoco AndAlso (Not CheckUniqueTelMobile(Item.TelMobile, Item.ID)) Then Return CheckItemResult.TelMobileNonUnivoco

        ' E-mail follows the same sequence as the mobile number: required, then format, then
        ' uniqueness.
        If EMailObbligatoria AndAlso String.IsNullOrEmpty(Item.IndirizzoEMail) Then Return CheckItemResult.IndirizzoMailObbligatorio

        If Not TPCommon.Stringhe.ISIndirizzoEMailOK(Item.IndirizzoEMail) Then Return CheckItemResult.IndirizzoMailNonCorretto
        If EMailUnivoca AndAlso (Not CheckUniqueEMail(Item.IndirizzoEMail, Item.ID)) Then Return CheckItemResult.IndirizzoMailNonUnivoco

        Return CheckItemResult.OK
    End Function

    Public Sub New(ByVal DBParams As DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
