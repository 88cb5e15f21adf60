/*
 * Reads and writes the upload tool's settings in one key under the local machine registry hive.
 * The constructor opens that key once and keeps it in m_baseRegistryKey. Load then fills the path
 * lists and scalar settings from the key's values and from three of its sub-keys, while Store
 * writes back only the user firmware path and the sub-folder flag. FirmwarePaths merges the stored
 * default folders with the user folder each time it is read, so changes to UserFirmwarePath or
 * IncludeSubFolders take effect without reloading. Registry access failures are swallowed, leaving
 * the current values in place.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Microsoft.Win32;
using System.IO;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   public class RegistrySettings
   {
      /// <summary>
      /// Opened relative to Registry.LocalMachine, so every setting here is machine-wide rather
      /// than per user.
      /// </summary>
      private const string FWUT_BASE_KEY = @"Software\Ixdalin Security Systems\OMNEO Firmware Upload Tool\";

      /// <summary>
      /// The singular names are read as values directly on the base key; the plural names are
      /// matched only as sub-keys, and every value inside such a sub-key becomes one list entry.
      /// </summary>
      private const string FAILSAFE_PATH = "FailsafePath";
      private const string FAILSAFE_PATHS = "FailsafePaths";
      private const string FIRMWARE_PATH = "FirmwarePath";
      private const string FIRMWARE_PATHS = "FirmwarePaths";
      private const string INCLUDE_SUB_FOLDERS = "IncludeSubFolders";
      private const string INSTALL_PATH = "InstallPath";
      private const string PLUGIN_PATH = "PluginPath";
      private const string PLUGIN_PATHS = "PluginPaths";
      private const string VERSION = "Version";

      /// <summary>
      /// Set by Load from the FirmwarePath value or by the caller; it is never stored in
      /// m_firmwarePaths and is merged in only by the FirmwarePaths getter.
      /// </summary>
      private string m_userFirmwarePath;
      private bool m_includeSubFolders;
      private string m_installPath;
      private string m_version;

      /// <summary>
      /// Nothing in the shown code removes from these lists: Load appends and skips entries already
      /// present by case-insensitive comparison, so a repeated Load does not duplicate entries read
      /// from sub-keys.
      /// </summary>
      private List<string> m_failsafePaths = new List<string>();
      private List<string> m_firmwarePaths = new List<string>();
      private List<string> m_pluginPaths = new List<string>();

      /// <summary>
      /// Null when the key is absent or could not be opened; every read and write checks for this,
      /// so all of them then do nothing.
      /// </summary>
      private RegistryKey m_baseRegistryKey;

      /// <summary>
      /// Each read wraps the live list, so entries added by a later Load also appear in a
      /// collection returned earlier.
      /// </summary>
      public ReadOnlyCollection<string> FailsafePaths
      {
         get { return new ReadOnlyCollection<string>( m_failsafePaths ); }
      }

      /// <summary>
      /// Builds a fresh list on each read: a copy of the stored defaults, minus any covered by the
      /// user folder, plus the user folder when no default covers it. Example with
      /// IncludeSubFolders true and default C:\Data\FW: user C:\Data\FW\Custom is covered, giving
      /// just C:\Data\FW; user C:\Data covers the default, giving just C:\Data. With
      /// IncludeSubFolders false, both folders are listed in either case.
      /// </summary>
      public ReadOnlyCollection<string> FirmwarePaths
      {
         get 
         {
            List<string> firmwarePaths = new List<string>( m_firmwarePaths );

            if( !string.IsNullOrEmpty( m_userFirmwarePath ) )
            {
               bool bUseUserPath = true;
               // Comparisons use absolute forms so that relative and absolute spellings of one
               // folder match; the user folder is added in this absolute form, while defaults keep
               // their stored spelling.
               string fullUserPath = Path.GetFullPath( m_userFirmwarePath );

               foreach( string path in m_firmwarePaths )
               {
                  string fullPath = Path.GetFullPath( path );

                  if( fullPath.Equals( fullUserPath, StringComparison.OrdinalIgnoreCase ) )
                  {
                     // If the paths are equal then we already have the user path in the list.
                     bUseUserPath = false;
                     break;
                  }

                  // The prefix test ends with a separator, so a folder whose name only starts with
                  // the same text is not seen as covered.
                  if( fullUserPath.StartsWith( fullPath.TrimEnd( Path.DirectorySeparatorChar ) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase ) && IncludeSubFolders )
                  {
                     // If the user path is a sub-path of a default path -and- sub-folders are included
                     // then we already have the user path in the list.
                     bUseUserPath = false;
                     break;
                  }

                  // When the user folder is an ancestor of a default path and subfolders are on,
                  // the default path is dropped and the user folder is searched in its place.
                  if( fullPath.StartsWith( fullUserPath.TrimEnd( Path.DirectorySeparatorChar ) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase ) && IncludeSubFolders )
                  {
                     // If the user path is the parent path of a default path -and- sub-folders are included then
                     // the default path is covered by the user path.
                     firmwarePaths.Remove( path );
                  }
               }

               // Still true only when no default equals the user folder or contains it while
               // sub-folders are included.
               if( bUseUserPath )
               {
                  firmwarePaths.Add( fullUserPath );
               }            
            }

            return new ReadOnlyCollection<string>( firmwarePaths ); 
         }
      }

      public string UserFirmwarePath
      {
         get { return m_userFirmwarePath; }
         set { m_userFirmwarePath = value; }
      }

      public bool IncludeSubFolders
      {
         get { return m_includeSubFolders; }
         set { m_includeSubFolders = value; }
      }

      public string InstallPath
      {
         get { return m_installPath; }
      }

      public ReadOnlyCollection<string> PluginPaths
      {
         get { return new ReadOnlyCollection<string>( m_pluginPaths ); }
      }

      public string Version
      {
         get { return m_version; }
      }
      
      /// <summary>
      /// Opens the registry key immediately but reads nothing; Load must be called before the
      /// properties reflect stored values.
      /// </summary>
      public RegistrySettings()
      {
         m_baseRegistryKey = GetFWUTRegistryKey();
      }

      public void Load()
      {
         ReadRegistryValues();
      }

      /// <summary>
      /// Writes through the handle opened at construction; if that handle is read-only, SetValue
      /// fails inside WriteRegistryValue and the failure is ignored.
      /// </summary>
      public void Store()
      {
         WriteRegistryValues();
      }

      /// <summary>
      /// Runs in two passes, values first and then sub-keys, because the PluginPaths entries are
      /// filtered against the PluginPath value, which must already be known.
      /// </summary>
      private void ReadRegistryValues()
      {
         if( m_baseRegistryKey != null )
         {
            // Held outside the loops so the single PluginPath value can be left out of the sub-key
            // entries and appended after them.
            string firmwarePluginPath = null;

            // Value names not handled by the switch are ignored, including plural names such as
            // FirmwarePaths if they occur as plain values.
            foreach( string valueName in m_baseRegistryKey.GetValueNames() )
            {
               switch( valueName )
               {
                  case FAILSAFE_PATH:
                     {
                        string path = ReadRegistryStringValue( m_baseRegistryKey, FAILSAFE_PATH );

                        // A missing, empty or non-string value reads as null or empty and is
                        // skipped; the case-insensitive Contains stops C:\Fail and c:\fail from
                        // both being listed.
                        if( !( string.IsNullOrEmpty( path ) )
                            && !( m_failsafePaths.Contains( path, StringComparer.OrdinalIgnoreCase ) ) )
                        {
                           m_failsafePaths.Add( path );
                        }
                        break;
                     }

                  case FIRMWARE_PATH:
                     {
                        // Overwrites any user path set before Load; the value is kept apart from
                        // m_firmwarePaths.
                        m_userFirmwarePath = ReadRegistryStringValue( m_baseRegistryKey, FIRMWARE_PATH );
                        break;
                     }

                  case INCLUDE_SUB_FOLDERS:
                     {
                        // Only a binary value whose first byte is 1 reads as true; any other
                        // stored form gives false.
                        m_includeSubFolders = ReadRegistryBoolValue( m_baseRegistryKey, INCLUDE_SUB_FOLDERS );
                        break;
                     }

                  case INSTALL_PATH:
                     {
                        m_installPath = ReadRegistryStringValue( m_baseRegistryKey, INSTALL_PATH );
                        break;
                     }

                  case PLUGIN_PATH:
                     {
                        // Not added to m_pluginPaths here, so that it ends up last in the list.
                        firmwarePluginPath = ReadRegistryStringValue( m_baseRegistryKey, PLUGIN_PATH );
                        break;
                     }

                  case VERSION:
                     {
                        m_version = ReadRegistryStringValue( m_baseRegistryKey, VERSION );
                        break;
                     }
               }
            }

            // Sub-keys are opened read-only, and each using disposes its sub-key after the if
            // statement it governs.
            foreach( string subKeyName in m_baseRegistryKey.GetSubKeyNames() )
            {
               switch( subKeyName )
               {
                  case FAILSAFE_PATHS:
                     {
                        // OpenSubKey returns null for a sub-key it cannot find, and the null check
                        // then skips it.
                        using( RegistryKey subKey = m_baseRegistryKey.OpenSubKey( FAILSAFE_PATHS ) )

                        if( subKey != null )
                        {
                           foreach( string valueName in subKey.GetValueNames() )
                           {
                              string path = ReadRegistryStringValue( subKey, valueName );

                              if( !( string.IsNullOrEmpty( path ) )
                                 && !( m_failsafePaths.Contains( path, StringComparer.OrdinalIgnoreCase ) ) )
                              {
                                 m_failsafePaths.Add( path );
                              }
                           }
                        }

                        break;
                     }

                  case FIRMWARE_PATHS:
                     {
                        using( RegistryKey subKey = m_baseRegistryKey.OpenSubKey( FIRMWARE_PATHS ) )

                        if( subKey != null )
                        {
                           foreach( string valueName in subKey.GetValueNames() )
                           {
                              // Only the data of each value is used, and value names are ignored;
                              // these entries are the defaults that FirmwarePaths later merges
                              // with the user folder.
                              string path = ReadRegistryStringValue( subKey, valueName );

                              if( !( string.IsNullOrEmpty( path ) )
                                 && !( m_firmwarePaths.Contains( path, StringComparer.OrdinalIgnoreCase ) ) )
                              {
                                 m_firmwarePaths.Add( path );
                              }
                           }
                        }

                        break;
                     }

                  case PLUGIN_PATHS:
                     {
                        using( RegistryKey subKey = m_baseRegistryKey.OpenSubKey( PLUGIN_PATHS ) )

                        if( subKey != null )
                        {
                           foreach( string valueName in subKey.GetValueNames() )
                           {
                              string path = ReadRegistryStringValue( subKey, valueName );

                              // The third test drops the PluginPath value from the sub-key entries
                              // so that it is listed once, at the end. Example: PluginPath C:\P
                              // with sub-key entries C:\A and c:\p gives the list C:\A, C:\P.
                              if( !( string.IsNullOrEmpty( path ) )
                                 && !( m_pluginPaths.Contains( path, StringComparer.OrdinalIgnoreCase ) )
                                 && !( path.Equals( firmwarePluginPath, StringComparison.OrdinalIgnoreCase ) ) )
                              {
                                 m_pluginPaths.Add( path );
                              }
                           }
                        }

                        break;
                     }
               }
            }

            // Note that this path is appended last only for the potential that it was provided 
            // manually to the registry and thus may violate the policy that the Installation Path
            // should be searched first.
            if( !string.IsNullOrEmpty( firmwarePluginPath ) )
            {
               m_pluginPaths.Add( firmwarePluginPath );
            }
         }
      }

      private void WriteRegistryValues()
      {
         // Note: we only save the user defined path and value for sub folder inclusion. This 
         // is done because the FWUT binary will load all of the default firmware image files
         // every time it is started. Writing these values to the registry will make the FWUT
         // read the registry multiple times over the uninstall/re-install process, as the
         // installer will call stand-alone instances of the FWUT which will load its 
         // configuration extremely quickly only to write back the exact same information.
         WriteRegistryValue( FIRMWARE_PATH, m_userFirmwarePath );
         // Stored as a one-byte binary value, the only form ReadRegistryBoolValue turns into true.
         WriteRegistryValue( INCLUDE_SUB_FOLDERS, m_includeSubFolders );
      }

      /// <summary>
      /// Any value that is not a string, such as a DWORD or binary value, yields null.
      /// </summary>
      private static string ReadRegistryStringValue( RegistryKey registryKey, string valueName )
      {
         return ReadRegistryObjectValue( registryKey, valueName ) as string;
      }

      /// <summary>
      /// A missing, empty or non-binary value gives false, as does any first byte other than 1:
      /// stored {1} reads true, while {0} or {2} reads false. Bytes after the first are ignored.
      /// </summary>
      private static bool ReadRegistryBoolValue( RegistryKey registryKey, string valueName )
      {
         bool bValue = false;

         byte[] val = ReadRegistryObjectValue( registryKey, valueName ) as byte[];

         if( ( val != null ) && ( val.Length > 0 ) )
         {
            bValue = ( val[0] == 1 );
         }

         return bValue;
      }

      /// <summary>
      /// Returns null for a null key, a missing value or any of the four caught failures, so
      /// callers cannot tell these cases apart.
      /// </summary>
      private static object ReadRegistryObjectValue( RegistryKey registryKey, string valueName )
      {
         object val = null;

         if( registryKey != null )
         {
            try
            {
               val = registryKey.GetValue( valueName );
            }
            catch( System.Security.SecurityException )
            {
            }
            catch( ObjectDisposedException )
            {
            }
            catch( IOException )
            {
            }
            catch( UnauthorizedAccessException )
            {
            }
         }

         return val;
      }

      /// <summary>
      /// A null value makes SetValue throw ArgumentNullException, which is caught, so a null user
      /// path leaves the stored value unchanged.
      /// </summary>
      private void WriteRegistryValue( string valueName, string value )
      {
         if( m_baseRegistryKey != null )
         {
            try
            {
               m_baseRegistryKey.SetValue( valueName, value, Microsoft.Win32.RegistryValueKind.String );
            }
            catch( ArgumentNullException )
            {
            }
            catch( ArgumentException )
            {
            }
            catch( ObjectDisposedException )
            {
            }
            catch( UnauthorizedAccessException )
            {
            }
            catch( System.Security.SecurityException )
            {
            }
            catch( IOException )
            {
            }
         }
      }

      private void WriteRegistryValue( string valueName, bool value )
      {
         if( m_baseRegistryKey != null )
         {
            // Encodes true as the single byte 1 and false as 0, the form ReadRegistryBoolValue
            // tests for.
            byte[] bValue = new byte[] { value ? (byte)1 : (byte)0 };

            try
            {
               m_baseRegistryKey.SetValue( valueName, bValue, Microsoft.Win32.RegistryValueKind.Binary );
            }
            catch( ArgumentNullException )
            {
            }
            catch( ArgumentException )
            {
            }
            catch( ObjectDisposedException )
            {
            }
            catch( UnauthorizedAccessException )
            {
            }
            catch( System.Security.SecurityException )
            {
            }
            catch( IOException )
            {
            }
         }
      }

      /// <summary>
      /// Tries a writable handle first so that Store can set values. On a SecurityException it
      /// falls back to a read-only handle, so settings still load but Store writes nothing. A
      /// missing key gives null from OpenSubKey.
      /// </summary>
      private static RegistryKey GetFWUTRegistryKey()
      {
         RegistryKey registryKey = null;

         try
         {
            // The key is created during installation but the sub-keys are not present. Therefore we need the ability
            // to write to the base key.
            registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( FWUT_BASE_KEY, true );
         }
         catch( ArgumentNullException )
         {
         }
         catch( ObjectDisposedException )
         {
         }
         catch( System.Security.SecurityException )
         {
            try
            {
               // A second SecurityException leaves registryKey null, so every later read and write
               // does nothing.
               registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( FWUT_BASE_KEY, false );
            }
            catch( System.Security.SecurityException )
            {
            }
         }

         return registryKey;
      }
   }
}
