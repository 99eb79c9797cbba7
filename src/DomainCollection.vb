Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation
#Region "DomainCollection"
Public Class DomainCollection
	Inherits List(Of Domain)

#Region "Properties"
	Default Public ReadOnly Property Item(ByVal domainType As DomainEnum) As Domain
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.Where(Function(d) d.DomainNumber = domainType).FirstOrDefault
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal domainNumber As Integer) As Domain
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.Where(Function(d) d.DomainNumber = domainNumber).FirstOrDefault
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal name As String) As Domain
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.Where(Function(d) d.Name = name).FirstOrDefault
		End Get
	End Property
#End Region

#Region "Collection Loading"
	Private Shared s_LastLoadTime As DateTime
	Private Shared ReadOnly s_Instance As New DomainCollection
	Private Shared ReadOnly s_SExPreventer As New SimultanousExecutionPreventer(Nothing)

	Protected Sub New()
	End Sub

	Public Shared Sub ReloadNow(ByVal sqlConn As SqlClient.SqlConnection,
										 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		Using seSuppressor As SimultanousExecutionPreventer.SimultaneousExecutionSuppressor = s_SExPreventer.TryTakeLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
			If seSuppressor Is Nothing Then
				Exit Sub
			End If
			Reload_Internal(sqlConn, sqlTrans)
		End Using
	End Sub

	Public Shared Sub ReloadNow()
		Using seSuppressor As SimultanousExecutionPreventer.SimultaneousExecutionSuppressor = s_SExPreventer.TryTakeLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
			If seSuppressor Is Nothing Then
				Exit Sub
			End If
			Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
				sqlConn.Open()
				Reload_Internal(sqlConn)
			End Using
		End Using
	End Sub

	Public Shared Function Instance() As DomainCollection
		If s_LastLoadTime.AddSeconds(1) < Date.Now Then
			ReloadNow()
		End If

		Return s_Instance
	End Function

	Public Shared Function IsInstanceLoaded() As Boolean
		Return s_Instance IsNot Nothing
	End Function

	Public Sub Save()
		Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			sqlConn.Open()
			Using sqlTrans = sqlConn.BeginTransaction
				For Each d As Domain In Me
					For Each c As Code In d
						c.Save(sqlConn, sqlTrans)
					Next
				Next
				sqlTrans.Commit()
			End Using
		End Using
	End Sub

#End Region

#Region "Methods"
	Private Shared Sub Reload_Internal(ByVal sqlConn As SqlConnection,
																		Optional ByVal sqlTrans As SqlTransaction = Nothing)
		Dim sql As New StringBuilder(128)
		sql.AppendLine("SELECT DomainNumber, Name, Description, Active ")
		sql.AppendLine("FROM   Domain")
		sql.AppendLine(";")

		sql.AppendLine("SELECT DomainNumber, CodeNumber, Name, Description, ")
		sql.AppendLine("       Field1, Field2, Field3, ")
		sql.AppendLine("       Date1, Date2, ")
		sql.AppendLine("       Integer1, Integer2, Integer3, ")
		sql.AppendLine("       Boolean1, Boolean2, ")
		sql.AppendLine("       Decimal1, Decimal2, Decimal3, ")
		sql.AppendLine("       Colour1, Colour2, ")
		sql.AppendLine("       Guid1, Guid2, ")
		sql.AppendLine("       Active, ")
		sql.AppendLine("       Sequence")
		sql.AppendLine("FROM	  Code")

		Using sqlCmd As New SqlCommand(sql.ToString, sqlConn)
			sqlCmd.Transaction = sqlTrans
			sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
			Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
				If sqlReader.HasRows Then
					Dim domainDomainNumber As Integer = sqlReader.GetOrdinal("DomainNumber")
					Dim domainName As Integer = sqlReader.GetOrdinal("Name")
					Dim domainDescription As Integer = sqlReader.GetOrdinal("Description")
					Dim domainActive As Integer = sqlReader.GetOrdinal("Active")

					Do While sqlReader.Read()
						Dim domainNumber As Integer = sqlReader.GetInt32(domainDomainNumber)
						If Not DomainCollection.s_Instance.Any(Function(d) d.DomainNumber = domainNumber) Then
							DomainCollection.s_Instance.Add(New Domain(domainNumber,
																												 sqlReader.GetString(domainName),
																												 sqlReader.GetString(domainDescription),
																												 sqlReader.GetBoolean(domainActive)
																												))
						End If
					Loop
				End If

				sqlReader.NextResult()

				If sqlReader.HasRows Then
					Dim ordCodeDomainNumber As Integer = sqlReader.GetOrdinal(Code.DomainDescriptor)
					Dim ordCodeCodeNumber As Integer = sqlReader.GetOrdinal(Code.CodeNumberDescriptor)
					Dim ordCodeName As Integer = sqlReader.GetOrdinal(Code.NameDescriptor)
					Dim ordCodeDescription As Integer = sqlReader.GetOrdinal(Code.DescriptionDescriptor)
					Dim ordCodeField1 As Integer = sqlReader.GetOrdinal(Code.Field1Descriptor)
					Dim ordCodeField2 As Integer = sqlReader.GetOrdinal(Code.Field2Descriptor)
					Dim ordCodeField3 As Integer = sqlReader.GetOrdinal(Code.Field3Descriptor)
					Dim ordCodeDate1 As Integer = sqlReader.GetOrdinal(Code.Date1Descriptor)
					Dim ordCodeDate2 As Integer = sqlReader.GetOrdinal(Code.Date2Descriptor)
					Dim ordCodeInteger1 As Integer = sqlReader.GetOrdinal(Code.Integer1Descriptor)
					Dim ordCodeInteger2 As Integer = sqlReader.GetOrdinal(Code.Integer2Descriptor)
					Dim ordCodeInteger3 As Integer = sqlReader.GetOrdinal(Code.Integer3Descriptor)
					Dim ordCodeBoolean1 As Integer = sqlReader.GetOrdinal(Code.Boolean1Descriptor)
					Dim ordCodeBoolean2 As Integer = sqlReader.GetOrdinal(Code.Boolean2Descriptor)
					Dim ordCodeDecimal1 As Integer = sqlReader.GetOrdinal(Code.Decimal1Descriptor)
					Dim ordCodeDecimal2 As Integer = sqlReader.GetOrdinal(Code.Decimal2Descriptor)
					Dim ordCodeDecimal3 As Integer = sqlReader.GetOrdinal(Code.Decimal3Descriptor)
					Dim ordCodeColour1 As Integer = sqlReader.GetOrdinal(Code.Colour1Descriptor)
					Dim ordCodeColour2 As Integer = sqlReader.GetOrdinal(Code.Colour2Descriptor)
					Dim ordCodeGuid1 As Integer = sqlReader.GetOrdinal(Code.Guid1Descriptor)
					Dim ordCodeGuid2 As Integer = sqlReader.GetOrdinal(Code.Guid2Descriptor)
					Dim ordCodeActive As Integer = sqlReader.GetOrdinal(Code.ActiveDescriptor)
					Dim codeSequence As Integer = sqlReader.GetOrdinal(Code.SequenceDescriptor)

					Dim getDecimal As Func(Of SqlDataReader, Integer, Decimal?) = Function(reader As SqlDataReader, ordinal As Integer) As Decimal?
																					  If reader.IsDBNull(ordinal) Then
																						  Return Nothing
																					  Else
																						  Return reader.GetDecimal(ordinal)
																					  End If
																				  End Function

					Do While sqlReader.Read()
						Dim codeDomainNumber As Integer = sqlReader.GetInt32(ordCodeDomainNumber)
						Dim currentDomain As Domain = DomainCollection.s_Instance(codeDomainNumber)
						If currentDomain IsNot Nothing Then
							Dim codeCodeNumber As Integer = sqlReader.GetInt32(ordCodeCodeNumber)

							If Not currentDomain.DeletedObjects.Any(Function(c) c.CodeNumber = codeCodeNumber) Then
								Dim currentCode As Code = currentDomain.FirstOrDefault(Function(c) c.CodeNumber = codeCodeNumber)
								If currentCode Is Nothing Then
									currentCode = New Code(currentDomain, codeCodeNumber)
									currentCode.BeginLoadEntity()
								Else
									currentCode.BeginReloadEntity()
								End If

								If Not currentCode.HasPropertyChanged(Code.NameDescriptor) Then
									currentCode.Name = sqlReader.GetString(ordCodeName)
								End If
								If Not currentCode.HasPropertyChanged(Code.DescriptionDescriptor) Then
									currentCode.Description = sqlReader.GetNullableString(ordCodeDescription, Nothing)
								End If
								If Not currentCode.HasPropertyChanged(Code.Field1Descriptor) Then
									currentCode.Field1 = sqlReader.GetNullableString(ordCodeField1, Nothing)
								End If
								If Not currentCode.HasPropertyChanged(Code.Field2Descriptor) Then
									currentCode.Field2 = sqlReader.GetNullableString(ordCodeField2, Nothing)
								End If
								If Not currentCode.HasPropertyChanged(Code.Field3Descriptor) Then
									currentCode.Field3 = sqlReader.GetNullableString(ordCodeField3, Nothing)
								End If
								If Not currentCode.HasPropertyChanged(Code.Date1Descriptor) Then
									currentCode.Date1 = sqlReader.GetDateTime(ordCodeDate1)
								End If
								If Not currentCode.HasPropertyChanged(Code.Date2Descriptor) Then
									currentCode.Date2 = sqlReader.GetDateTime(ordCodeDate2)
								End If
								If Not currentCode.HasPropertyChanged(Code.Integer1Descriptor) Then
									currentCode.Integer1 = sqlReader.GetNullableInt32(ordCodeInteger1)
								End If
								If Not currentCode.HasPropertyChanged(Code.Integer2Descriptor) Then
									currentCode.Integer2 = sqlReader.GetNullableInt32(ordCodeInteger2)
								End If
								If Not currentCode.HasPropertyChanged(Code.Integer3Descriptor) Then
									currentCode.Integer3 = sqlReader.GetNullableInt32(ordCodeInteger3)
								End If
								If Not currentCode.HasPropertyChanged(Code.Boolean1Descriptor) Then
									currentCode.Boolean1 = sqlReader.GetNullableBoolean(ordCodeBoolean1)
								End If
								If Not currentCode.HasPropertyChanged(Code.Boolean2Descriptor) Then
									currentCode.Boolean2 = sqlReader.GetNullableBoolean(ordCodeBoolean2)
								End If
								If Not currentCode.HasPropertyChanged(Code.Decimal1Descriptor) Then
									currentCode.Decimal1 = getDecimal.Invoke(sqlReader, ordCodeDecimal1)
								End If
								If Not currentCode.HasPropertyChanged(Code.Decimal2Descriptor) Then
									currentCode.Decimal2 = getDecimal.Invoke(sqlReader, ordCodeDecimal2)
								End If
								If Not currentCode.HasPropertyChanged(Code.Decimal3Descriptor) Then
									currentCode.Decimal3 = getDecimal.Invoke(sqlReader, ordCodeDecimal3)
								End If
								Dim dbColour1 As Integer? = sqlReader.GetNullableInt32(ordCodeColour1)
								Dim dbColour2 As Integer? = sqlReader.GetNullableInt32(ordCodeColour2)
								If Not currentCode.HasPropertyChanged(Code.Colour1Descriptor) Then
									currentCode.Colour1 = If(dbColour1.HasValue, Drawing.Color.FromArgb(dbColour1.Value), Drawing.Color.Empty)
								End If
								If Not currentCode.HasPropertyChanged(Code.Colour2Descriptor) Then
									currentCode.Colour2 = If(dbColour2.HasValue, Drawing.Color.FromArgb(dbColour2.Value), Drawing.Color.Empty)
								End If
								If Not currentCode.HasPropertyChanged(Code.Guid1Descriptor) Then
									currentCode.Guid1 = sqlReader.GetNullableGuid(ordCodeGuid1)
								End If
								If Not currentCode.HasPropertyChanged(Code.Guid2Descriptor) Then
									currentCode.Guid2 = sqlReader.GetNullableGuid(ordCodeGuid2)
								End If
								If Not currentCode.HasPropertyChanged(Code.ActiveDescriptor) Then
									currentCode.Active = sqlReader.GetBoolean(ordCodeActive)
								End If
								If Not currentCode.HasPropertyChanged(Code.SequenceDescriptor) Then
									currentCode.Sequence = sqlReader.GetNullableInt32(codeSequence)
								End If

								If currentCode.IsLoading Then
									currentDomain.Add(currentCode)
								End If
							End If
						End If
					Loop

					For Each d As Domain In DomainCollection.s_Instance
						Dim codesToRemove As New List(Of Code)(d.Where(Function(c)
																			Return Not c.IsLoading And Not c.IsReloading And Not c.PersistenceState = IPersistenceState.PersistenceStateEnum.InValid
																		End Function))
						For Each c As Code In codesToRemove
							d.Remove(c)
						Next
						For Each c As Code In d.Where(Function(ci) ci.IsLoading)
							c.EndLoadEntity()
						Next
						d.EndLoadEntities()
					Next
				End If
			End Using

			DomainCollection.s_LastLoadTime = DateTime.Now
		End Using
	End Sub

#End Region
End Class
#End Region
