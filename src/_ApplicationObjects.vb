''' <summary>
''' Per-context DTE object, set by Startup and released by ShutdownHelper.
''' </summary>
Public Module _ApplicationObjects
       <System.ContextStaticAttribute()> Public DTE As EnvDTE._DTE
   End Module
