/*
 * Stores a version string and a package version string together with the list of file entries. The
 * class is marked serializable, like the entries it holds.
 */
using System;
using System.Collections.Generic;


namespace updatelibrary.Data
{
    [Serializable]
    public class UpdateSaveFile
    {

        List<UpdateFileInfo> _coll;

        public string VersionString { get; set; }

        public string PackageVersionString { get; set; }

        public List<UpdateFileInfo> UpdateFileCollection
        {
            get { return _coll; }
            set { _coll = value; }
        }

        public UpdateSaveFile(string _version, string _packageVersion)
        {
            VersionString = _version;
            PackageVersionString = _packageVersion;

            // Starts with an empty list, so a newly constructed instance never has a null
            // collection.
            UpdateFileCollection = new List<UpdateFileInfo>();
        }
    }

}
