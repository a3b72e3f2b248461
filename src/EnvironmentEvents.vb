''' <summary>
''' Holds the environment's event source objects as per-context WithEvents fields, which
''' _Startup.Startup fills from the host site and ShutdownHelper releases. Assigning one of these
''' fields connects the Handles clauses below. The one handler here normalizes whitespace in each
''' saved document and saves it again, and the bypass_ flag stops that second save from starting the
''' cycle again.
''' </summary>
Public Module EnvironmentEvents
       <System.ContextStaticAttribute()> Public WithEvents DTEEvents As EnvDTE.DTEEvents
       <System.ContextStaticAttribute()> Public WithEvents DocumentEvents As EnvDTE.DocumentEvents
       <System.ContextStaticAttribute()> Public WithEvents WindowEvents As EnvDTE.WindowEvents
       <System.ContextStaticAttribute()> Public WithEvents TaskListEvents As EnvDTE.TaskListEvents
       <System.ContextStaticAttribute()> Public WithEvents FindEvents As EnvDTE.FindEvents
       <System.ContextStaticAttribute()> Public WithEvents OutputWindowEvents As EnvDTE.OutputWindowEvents
       <System.ContextStaticAttribute()> Public WithEvents SelectionEvents As EnvDTE.SelectionEvents
       <System.ContextStaticAttribute()> Public WithEvents BuildEvents As EnvDTE.BuildEvents
       <System.ContextStaticAttribute()> Public WithEvents SolutionEvents As EnvDTE.SolutionEvents
       <System.ContextStaticAttribute()> Public WithEvents SolutionItemsEvents As EnvDTE.ProjectItemsEvents
       <System.ContextStaticAttribute()> Public WithEvents MiscFilesEvents As EnvDTE.ProjectItemsEvents
       <System.ContextStaticAttribute()> Public WithEvents DebuggerEvents As EnvDTE.DebuggerEvents

       Private Sub DocumentEvents_DocumentSaved(ByVal Document As EnvDTE.Document) Handles DocumentEvents.DocumentSaved
           ' The re-save below raises DocumentSaved again, and this flag makes that nested call
           ' return at once instead of looping.
           If bypass_ Then
               bypass_ = False
               Return
           End If
           Dim changed As Boolean = False
           Dim td As EnvDTE.TextDocument = CType(Document.Object("TextDocument"), EnvDTE.TextDocument)
           ' Or does not short-circuit, so both replacements always run. For example, "a<tab>b  "
           ' becomes "a  b".
           changed = changed Or td.ReplacePattern("\t", "  ", find_options_, Nothing) ' Convert tabs to spaces.
           changed = changed Or td.ReplacePattern(":Zs+$", "", find_options_, Nothing) ' Remove trailing whitespace.
           ' ReplacePattern returns True only when something was replaced, so an unchanged file is
           ' not saved twice.
           If changed Then
               bypass_ = True
               Document.Save()
           End If
       End Sub

       Private bypass_ As Boolean = False
       Private find_options_ As Integer = EnvDTE.vsFindOptions.vsFindOptionsRegularExpression
   End Module
