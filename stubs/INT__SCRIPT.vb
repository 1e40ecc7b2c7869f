' Stand-in for the ERP host: the script engine interface that the host hands to every entity.
Public Interface INT__SCRIPT
End Interface
