' Joins the non-null strings of a group into one SQL string separated by ";", as a SQL Server CLR
' aggregate. Each value is stored with a leading ";", so merged partial results keep their
' separators and Terminate drops only the first character. Write and Read carry the buffer as one
' string between partial states.
Imports Microsoft.SqlServer.Server
Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Text

Namespace wawi_basis_2013

' Verkettet alle Strings, getrennt durch ";"

<Serializable()> _
<SqlUserDefinedAggregate(Format.UserDefined, IsInvariantToNulls:=True, IsInvariantToDuplicates:=False, IsInvariantToOrder:=True, IsNullIfEmpty:=True, MaxByteSize:=8000)> _
Public Structure fn_liste
	Implements IBinarySerialize

	Private ergebnis As StringBuilder

	Public Sub Init()
		ergebnis = New StringBuilder
	End Sub

	Public Sub Accumulate(ByVal value As SqlString)
		If value.IsNull = False Then
			ergebnis.Append(";" & value.ToString)
		End If
	End Sub

	Public Sub Merge(ByVal value As fn_liste)

		ergebnis.Append(value.ergebnis)

	End Sub

	Public Function Terminate() As SqlString

		If ergebnis.ToString.Length = 0 Then
			Return SqlString.Null
		End If
		Dim liste As String = ergebnis.ToString
		' Values "a" and "b" give ";a;b", trimmed here to "a;b".
		liste = liste.Substring(1)
		Return New SqlString(liste)
	End Function

	Public Sub Read(ByVal r As System.IO.BinaryReader) Implements Global.Microsoft.SqlServer.Server.IBinarySerialize.Read

		ergebnis = New StringBuilder(r.ReadString)
	End Sub

	Public Sub Write(ByVal w As System.IO.BinaryWriter) Implements Global.Microsoft.SqlServer.Server.IBinarySerialize.Write

		w.Write(ergebnis.ToString())

	End Sub

End Structure

End Namespace
