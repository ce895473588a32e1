using System.Web.UI;

// Client resources the controls register, embedded under these names by the project file.
[assembly: WebResource("EvbeDex.HyperControls.HyperGrid.js", "text/javascript")]
[assembly: WebResource("EvbeDex.HyperControls.SuperHyperGrid.js", "text/javascript")]
[assembly: WebResource("EvbeDex.HyperControls.HyperTabStrip.js", "text/javascript")]
[assembly: WebResource("EvbeDex.HyperControls.HyperTreeView.js", "text/javascript")]
[assembly: WebResource("EvbeDex.HyperControls.HyperSplitter.js", "text/javascript")]
[assembly: WebResource("EvbeDex.HyperControls.HyperTreeView.css", "text/css")]
