' Holds two Boolean flags, both false unless set, visible only within this assembly.
Option Strict Off
Option Explicit On

Imports InnovatorAdmin
Imports InnovatorCore
Imports System.Data.SqlClient
Imports Aras.IOM


Friend Class UpdateItemInstructions

  Friend PostponeUniqueConstraintModification As Boolean = False
  Friend RebuildUniqueConstraint As Boolean = False

End Class
