Imports Robin.PDFImporter.Batch
Imports Robin.Common.Security
Imports Tortalix.Standard.Utilities
Imports Tortalix.Standard.Logging
Imports Robin.PDFImporter.Forms
Imports Tortalix.Standard.BaseClass.Batch

Namespace My
Partial Friend Class MyApplication

End Class

End Namespace
