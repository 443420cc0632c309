''' <summary>
''' A client's own rules, handed to DBStructure by the calling program (Mod_GlobalVariables.
''' Initialise). GeneralLedger is the client's general-ledger object, which picks the GL account
''' and location of each distribution line; the files call it late-bound, so each client supplies
''' its own. A program that supplies none gets Nothing, and a distribution that needs it reports
''' the failure through the handler.
''' </summary>
Public Class Library
    Public Property GeneralLedger As Object
End Class
