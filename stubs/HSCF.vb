' Stands in for the maker's HSCF library, which cannot be had here.
Namespace Global.HSCF.Communication.ScsServices.Client
End Namespace
