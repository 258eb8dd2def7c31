''' <summary>
''' Names the kinds of FTP server system; FTP_Unknown takes the implicit value 0, the enum's
''' default.
''' </summary>
Friend Enum SystemTypeFtp
  FTP_Unknown
  FTP_Unix
  FTP_Clix
  FTP_WindowsNT
  FTP_Ibm_Mvs
  FTP_Qvt
  FTP_Ncsa
  FTP_Chamaleon
  FTP_Multinet
  FTP_Vms_Ucx
  FTP_UnixBsd199103
  FTP_UnixOSF1
  FTP_UnixBsd44
  FTP_ServU
  FTP_UnixBsd199306
  FTP_SunOS
  FTP_GuildFTP
  FTP_Nothing
End Enum
