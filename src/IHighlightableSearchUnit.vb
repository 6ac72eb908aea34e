' Declares one method that takes a ListView and a color to apply.
Imports System.Windows.Forms
Imports System.Drawing

Public Interface IHighlightableSearchUnit
    Sub EnsureColorizedOnFind(lv As ListView, fcolor As Color)
End Interface
