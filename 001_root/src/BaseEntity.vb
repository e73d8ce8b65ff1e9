' Empty base class shared by the MPIN calculation entities.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations

Public Class BaseEntity
End Class
