/*
 * Holds the six text values for one file entry: name, a special-folder value, destination folder,
 * action, link and description. The constructor sets all six together, and the class is marked
 * serializable so instances can be persisted.
 */
using System;

namespace updatelibrary.Data
{
    [Serializable]
    public class UpdateFileInfo
    {
        public string name { get; set; }

        public string SpecialFolder { get; set; }

        public string destinationFolder { get; set; }

        public string action { get; set; }

        public string Link { get; set; }

        public string description { get; set; }

        public UpdateFileInfo(string _name, string _SpecialFolder, string _destinationFolder, string _action, string _Link, string _desc)
        {
            name = _name;
            SpecialFolder = _SpecialFolder;
            destinationFolder = _destinationFolder;
            action = _action;
            Link = _Link;
            description = _desc;
        }

    }



}
