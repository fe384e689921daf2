// Stand-in for the meter's native engine: makes its namespace visible to every file of the
// CyriVan assembly, as the native headers did.
global using MagicMaxEngine;
