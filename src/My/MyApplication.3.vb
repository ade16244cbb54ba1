Imports Robin.Common.Security
Imports Tortalix.Standard.Utilities
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Forms
Imports Robin.PDFImporter.Batch
Imports Tortalix.Standard.BaseClass.Batch
Imports Tortalix.Standard

Namespace My
Partial Friend Class MyApplication

End Class
End Namespace
