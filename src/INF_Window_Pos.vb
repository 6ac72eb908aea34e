Imports System.Collections.Generic ' Required for List(Of)
Imports System.Linq               ' Required for LINQ
Imports System.Windows.Forms
