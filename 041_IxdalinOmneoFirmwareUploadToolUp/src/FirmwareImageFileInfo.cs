/*
 * Immutable description of one firmware image file: the constructor stores its file name, version,
 * image headers and model details together with the leading model id, and the read-only properties
 * hand them back unchanged.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Ixdalin.Omneo.FirmwareImageHandling;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   public class FirmwareImageFileInfo
   {
      private string m_fileName;
      private short m_version;
      private IList<FirmwareImageHeader> m_headers;
      private string m_modelName;
      private string m_modelVersion;
      private string m_modelDescription;
      private ulong m_leadingModelId;

      /// <summary>
      /// No argument is checked; null strings and a null headers list are stored exactly as given.
      /// </summary>
      public FirmwareImageFileInfo( string fileName, short version, IList<FirmwareImageHeader> headers, string modelName, string modelVersion, string modelDescription, ulong leadingModelId )
      {
         m_fileName = fileName;
         m_version = version;
         m_headers = headers;
         m_modelName = modelName;
         m_modelVersion = modelVersion;
         m_modelDescription = modelDescription;
         m_leadingModelId = leadingModelId;
      }

      public string FileName
      {
         get
         {
            return m_fileName;
         }
      }

      public short Version
      {
         get
         {
            return m_version;
         }
      }

      public ReadOnlyCollection<FirmwareImageHeader> Headers
      {
         get
         {
            // Wraps the stored list instead of copying it, so later changes to the list given to
            // the constructor show through here; a null headers list makes this getter throw
            // ArgumentNullException.
            return new ReadOnlyCollection<FirmwareImageHeader>( m_headers );
         }
      }

      public string ModelName
      {
         get
         {
            return m_modelName;
         }
      }

      public string ModelVersion
      {
         get
         {
            return m_modelVersion;
         }
      }

      public string ModelDescription
      {
         get
         {
            return m_modelDescription;
         }
      }

      public ulong LeadingModelId
      {
         get
         {
            return m_leadingModelId;
         }
      }
   }
}
