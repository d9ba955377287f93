''' <summary>
''' Exposes one shared EnvDTE automation object reference to the rest of the program.
''' </summary>
Public Module _ApplicationObjects
    ''' <summary>
    ''' ContextStatic keeps a separate value per context; unassigned contexts read Nothing.
    ''' </summary>
    <System.ContextStatic()> Public DTE As EnvDTE._DTE
End Module
