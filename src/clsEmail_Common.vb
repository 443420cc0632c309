Imports CommonLibrary
Imports CommonLibrary.clsCommon
Imports CommonLibrary.clsCommon_Validations

Partial Public Class clsEmail_Common


End Class
