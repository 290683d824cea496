Imports System.Security
<Assembly: AllowPartiallyTrustedCallers()>
<Assembly: CLSCompliant(True)>
