Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Reflection


<Global.System.Data.Linq.Mapping.DatabaseAttribute(Name:="Detail")>  _
Partial Public Class DataInterfaceDataContext
	Inherits System.Data.Linq.DataContext
	
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New AttributeMappingSource
	
  #Region "Extensibility Method Definitions"
  Partial Private Sub OnCreated()
  End Sub
  #End Region
	
	Public Sub New()
		MyBase.New(Global.Syvoza.DataInterface.My.MySettings.Default.DetailConnectionString, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.AddCaisse")>  _
	Public Function AddCaisse(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="date", DbType:="VarChar(10)")> ByVal [date] As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal montantInit As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByVal cloture As System.Nullable(Of Boolean), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef id As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idMag, [date], montantInit, cloture, id)
		id = CType(result.GetParameterValue(4),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.AddTicket")>  _
	Public Function AddTicket(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idCaisse As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idVendeur As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal montant As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(30)")> ByVal nomClient As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal optionTicket As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="DateTime")> ByVal heure As System.Nullable(Of Date), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idFidel As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef id As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef num As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idCaisse, idVendeur, montant, nomClient, optionTicket, heure, idFidel, id, num)
		id = CType(result.GetParameterValue(7),System.Nullable(Of Integer))
		num = CType(result.GetParameterValue(8),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.AddTicketLigne")>  _
	Public Function AddTicketLigne(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idTicket As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal idArticle As System.Nullable(Of Long), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal pVente As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal remise As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idTypeRemise As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="TVA", DbType:="Decimal")> ByVal tVA As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal pAchat As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal idAncienArticle As System.Nullable(Of Long), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal quantite As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByRef id As System.Nullable(Of Long)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idTicket, idArticle, pVente, remise, idTypeRemise, tVA, pAchat, idAncienArticle, quantite, id)
		id = CType(result.GetParameterValue(9),System.Nullable(Of Long))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.AddTicketReglement")>  _
	Public Function AddTicketReglement(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idTicket As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(30)")> ByVal libelle As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idTypeReglement As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal montant As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByVal montantDevise As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="date", DbType:="VarChar(10)")> ByVal [date] As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef id As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idTicket, libelle, idTypeReglement, montant, montantDevise, [date], id)
		id = CType(result.GetParameterValue(6),System.Nullable(Of Integer))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.GetCaisse")>  _
	Public Function GetCaisse(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(Name:="date", DbType:="VarChar(10)")> ByVal [date] As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef id As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Bit")> ByRef closed As System.Nullable(Of Boolean)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idMag, [date], id, closed)
		id = CType(result.GetParameterValue(2),System.Nullable(Of Integer))
		closed = CType(result.GetParameterValue(3),System.Nullable(Of Boolean))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.MS_DataInterfaceGetArtInfo")>  _
	Public Function MS_DataInterfaceGetArtInfo(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByRef pam As System.Nullable(Of Decimal), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByRef tva As System.Nullable(Of Decimal)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idMag, idArt, pam, tva)
		pam = CType(result.GetParameterValue(2),System.Nullable(Of Decimal))
		tva = CType(result.GetParameterValue(3),System.Nullable(Of Decimal))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.MS_DataInterfaceUpdateStock")>  _
	Public Function MS_DataInterfaceUpdateStock(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal qtt As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idArt, idMag, qtt)
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.MS_DataInterfaceGetStock")>  _
	Public Function MS_DataInterfaceGetStock(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="BigInt")> ByVal idArt As System.Nullable(Of Long), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal")> ByRef pv As System.Nullable(Of Decimal)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idArt, idMag, pv)
		pv = CType(result.GetParameterValue(2),System.Nullable(Of Decimal))
		Return CType(result.ReturnValue,Integer)
	End Function
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.MS_ChangeTicketRegl")>  _
	Public Function MS_ChangeTicketRegl(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idTicket As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal modeRegl As System.Nullable(Of Integer), <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(30)")> ByVal libelle As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(System.Reflection.MethodInfo.GetCurrentMethod,MethodInfo), idTicket, modeRegl, libelle)
		Return CType(result.ReturnValue,Integer)
	End Function
End Class
