' Wraps text file writes and reads so that failures come back as a result rather than an
' exception. It also maps .NET types to DbType values through their TypeCode.
Imports System.IO

Namespace Utilities

    Public Module modFileFunctions

        ''' <summary>Writes (or appends) the text; False with sErr set when it fails.</summary>
        Public Function SaveTextToFile(sData As String, sFullPath As String, Optional ByRef sErr As String = "", Optional bAppend As Boolean = False) As Boolean
            Try
                ' Appending adds a line break after the text, so successive calls form separate
                ' lines; overwriting writes sData exactly.
                If bAppend Then File.AppendAllText(sFullPath, sData & Environment.NewLine) Else File.WriteAllText(sFullPath, sData)
                Return True
            Catch ex As Exception
                ' On success sErr is left as it was.
                sErr = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>The file's text, or sDefault when it cannot be read.</summary>
        Public Function GetFileContents(sFullPath As String, Optional sDefault As String = "") As String
            Try
                Return File.ReadAllText(sFullPath)
            Catch ex As Exception
                ' A missing file and a read error both give sDefault.
                Return sDefault
            End Try
        End Function

    End Module

    Public Class TypeConvertor
        Public Shared Function ToDbType(t As Type) As DbType
            ' Char, SByte, the unsigned integers and a null t (TypeCode.Empty) fall to Case Else
            ' and end as Object.
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Boolean : Return DbType.Boolean
                Case TypeCode.Byte : Return DbType.Byte
                Case TypeCode.Int16 : Return DbType.Int16
                Case TypeCode.Int32 : Return DbType.Int32
                Case TypeCode.Int64 : Return DbType.Int64
                Case TypeCode.Single : Return DbType.Single
                Case TypeCode.Double : Return DbType.Double
                Case TypeCode.Decimal : Return DbType.Decimal
                Case TypeCode.DateTime : Return DbType.DateTime
                Case TypeCode.String : Return DbType.String
                Case Else
                    ' Byte arrays and Guid share TypeCode.Object, so exact type checks tell them
                    ' apart.
                    If t Is GetType(Byte()) Then Return DbType.Binary
                    If t Is GetType(Guid) Then Return DbType.Guid
                    Return DbType.Object
            End Select
        End Function
    End Class

End Namespace
