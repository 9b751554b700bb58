// Stand-in for the maker's wyUpgrade library: downloads url + remote name into the run directory.
using System;
using System.IO;
using System.Net;

namespace wyUpgrade
{
    public class Upgrade
    {
        private readonly string mRunDir;

        public Upgrade(string runDir)
        {
            mRunDir = runDir;
        }

        public bool Upgrade_Download(string url, string remoteName, string localName)
        {
            try
            {
                using (WebClient client = new WebClient())
                {
                    File.WriteAllBytes(mRunDir + localName, client.DownloadData(url + remoteName));
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
