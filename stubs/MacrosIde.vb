' Plain stand-in for the Visual Studio macros IDE, which does not run here and is not rebuilt: the
' site that hands the macro project its DocumentEvents source and DTE, and text files opened as
' documents. Each EnvDTE interface is a transparent proxy that forwards a call to the same-named
' public member of a class below; any other member throws NotSupportedException.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Text.RegularExpressions

Namespace MacrosIde
    Public Class Ide
        Implements Microsoft.Vsa.IVsaSite

        ''' <summary>Raised after each save, as the IDE's DocumentEvents source does.</summary>
        Public Event DocumentSaved As EnvDTE._dispDocumentEvents_DocumentSavedEventHandler

        Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
            If eventSourceName = "DocumentEvents" Then Return Forwarder.Make(GetType(EnvDTE.DocumentEvents), Me)
            Return Nothing
        End Function

        Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
            If name = "DTE" Then Return Forwarder.Make(GetType(EnvDTE._DTE), Me)
            Return Nothing
        End Function

        Public Function Open(ByVal path As String) As EnvDTE.Document
            Return New Document(Me, path).Proxy
        End Function

        Friend Sub RaiseSaved(ByVal document As EnvDTE.Document)
            RaiseEvent DocumentSaved(document)
        End Sub
    End Class

    ''' <summary>A text file open in the editor; serves both EnvDTE.Document and its TextDocument.</summary>
    Public Class Document
        Private ReadOnly ide_ As Ide
        Private text_ As String
        Friend ReadOnly Proxy As EnvDTE.Document

        Public Sub New(ByVal ide As Ide, ByVal path As String)
            ide_ = ide
            FullName = System.IO.Path.GetFullPath(path)
            text_ = File.ReadAllText(FullName)
            Proxy = Forwarder.Make(GetType(EnvDTE.Document), Me)
        End Sub

        Public ReadOnly Property FullName As String

        Public Function [Object](Optional ByVal modelKind As String = "") As Object
            If modelKind = "TextDocument" Then Return Forwarder.Make(GetType(EnvDTE.TextDocument), Me)
            Return Nothing
        End Function

        ''' <summary>Writes the text to the file, then raises DocumentSaved with this document.</summary>
        Public Function Save(Optional ByVal fileName As String = "") As EnvDTE.vsSaveStatus
            File.WriteAllText(FullName, text_)
            ide_.RaiseSaved(Proxy)
            Return EnvDTE.vsSaveStatus.vsSaveSucceeded
        End Function

        ''' <summary>
        ''' Replaces within each line, leaving its line end alone, as the editor does. With
        ''' vsFindOptionsRegularExpression the pattern is the editor's expression, where :Zs is \p{Zs}.
        ''' With vsFindOptionsMatchWholeWord a match next to a word character is skipped.
        ''' </summary>
        Public Function ReplacePattern(ByVal pattern As String, ByVal replace As String, Optional ByVal vsFindOptionsValue As Integer = 0, Optional ByRef tags As EnvDTE.TextRanges = Nothing) As Boolean
            If (vsFindOptionsValue And EnvDTE.vsFindOptions.vsFindOptionsRegularExpression) <> 0 Then
                pattern = pattern.Replace(":Zs", "\p{Zs}")
            Else
                pattern = Regex.Escape(pattern)
            End If
            If (vsFindOptionsValue And EnvDTE.vsFindOptions.vsFindOptionsMatchWholeWord) <> 0 Then pattern = "(?<!\w)(?:" & pattern & ")(?!\w)"
            Dim line As New Regex(pattern)
            Dim before As String = text_
            text_ = Regex.Replace(text_, "[^\r\n]+", Function(m) line.Replace(m.Value, replace))
            Return text_ <> before
        End Function
    End Class

    Friend Class Forwarder
        Inherits RealProxy
        Private ReadOnly target_ As Object

        Private Sub New(ByVal type As Type, ByVal target As Object)
            MyBase.New(type)
            target_ = target
        End Sub

        Public Shared Function Make(ByVal type As Type, ByVal target As Object) As Object
            Return New Forwarder(type, target).GetTransparentProxy()
        End Function

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim [call] As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Dim method As MethodInfo = target_.GetType().GetMethod([call].MethodName)
            If method Is Nothing Then Return New ReturnMessage(New NotSupportedException([call].MethodName), [call])
            Dim args As Object() = [call].Args
            Try
                Return New ReturnMessage(method.Invoke(target_, args), args, args.Length, [call].LogicalCallContext, [call])
            Catch ex As TargetInvocationException
                Return New ReturnMessage(ex.InnerException, [call])
            End Try
        End Function
    End Class
End Namespace
