' Declares a public class that has no members, state or behaviour.
Imports TTDataAccess
Imports WELNONOFRW
Imports DAL_INSUR
Imports BL_INSUR

Public Class OM_TargetEnt


End Class
