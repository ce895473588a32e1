/*
 * Holds client validation data: module names in VMs, and their parameters in VPs keyed by module
 * name.
 */
using System.Collections.Generic;

namespace EvbeDex.HyperControls 
{
	public class ValidationSettings
	{
		public string lt = "";
		public string vcID = "";
		public List<string> VMs = new List<string>();
		public Dictionary<string, object> VPs = new Dictionary<string, object>();
	}
}
