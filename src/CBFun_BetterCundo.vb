Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Bricscad


Imports Teigha.Runtime

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.TORTERIOTools
