using System;
using System.Management;

/// <summary>
/// Provides a series of system support commands. 
/// </summary>
internal static class SysManagement
{

    /// <summary>
    /// Retrieves the OS serial number.
    /// </summary>
    /// <returns>The serial number, or "UNKNOWN" if not available.</returns>
    public static string GetOSSerialNumber()
    {
        //Locals
        ManagementObjectSearcher mos;
        // The searcher and collection are not disposed here, so their WMI handles remain until
        // they are finalized.
        ManagementObjectCollection moc;
        object wmiObj;

        // Setup query
        try
        {
            // Create the searcher
            mos = new ManagementObjectSearcher("Select SerialNumber From Win32_OperatingSystem");
            
            // Run query
            moc = mos.Get();

            // Look for value
            foreach (ManagementObject mo in moc)
            {
                // Pull value
                try
                {
                    // Errors reading one object are swallowed so the remaining objects can still
                    // be tried. Any outer failure, such as WMI being unavailable, falls back to
                    // "UNKNOWN".
                    wmiObj = mo["SerialNumber"];

                    // Check for non-null
                    if (object.ReferenceEquals(wmiObj, null) == false &&
                        object.ReferenceEquals(wmiObj, System.DBNull.Value) == false)
                    {
                        // Get string
                        string aSerial = wmiObj.ToString();

                        // Check for empty string
                        if (!string.IsNullOrEmpty(aSerial))
                            return aSerial;
                    }
                }
                catch
                {
                    // No output
                }
            }
        }
        catch
        {
        }

        // Return default
        return "UNKNOWN";
    }
}
