/*
 * Turns an SSHCompressionAlgorithm flag value into an ordered array of CompressionAlgorithm
 * values.
 */
using System;
using System.Linq;
using System.Collections;
using EnterpriseDT.Net.Ssh.Routrek.SSHC;

namespace EnterpriseDT.Net.Ssh
{
    class CompressionAlgorithmConverter
    {
        internal static CompressionAlgorithm[] Convert(SSHCompressionAlgorithm alg)
        {
            ArrayList a = new ArrayList();
            bool zlibPreferred = false;
            // Only an exact match on AllPreferZlib puts Zlib first; otherwise Zlib can only follow
            // None.
            if (alg == SSHCompressionAlgorithm.AllPreferZlib)
            {
                zlibPreferred = true;
                a.Add(CompressionAlgorithm.Zlib);
            }
            if ((alg & SSHCompressionAlgorithm.None) != 0)
                a.Add(CompressionAlgorithm.None);
            // zlibPreferred keeps Zlib from being listed twice if AllPreferZlib also carries the
            // Zlib bit.
            if ((alg & SSHCompressionAlgorithm.Zlib) != 0 && !zlibPreferred)
                a.Add(CompressionAlgorithm.Zlib);
            return (CompressionAlgorithm[])a.ToArray(typeof(CompressionAlgorithm));
        }
    }
}
