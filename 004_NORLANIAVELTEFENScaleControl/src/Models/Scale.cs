/*
 * Scale connection settings as returned by the API's scales endpoint, used by ScaleController to
 * configure the port.
 */
namespace NORLANIA.VELTEFEN.ScaleControl.Models
{
    public class Scale
    {
        public Guid oid { get; set; }
        /// <summary>
        /// A null companyId never matches a company filter in GetScales.
        /// </summary>
        public Guid? companyId { get; set; }
        public string? companyName { get; set; }
        public string? scaleName { get; set; }
        public string? hostName { get; set; }
        public int port { get; set; }
        public int baudRate { get; set; }
        public int dataBits { get; set; }
        /// <summary>
        /// Parsed as a UniversalPortType name; unparseable or null values fall back to TCP.
        /// </summary>
        public string? portType { get; set; }
        /// <summary>
        /// Parsed as a UniversalParity name; unparseable or null values fall back to None.
        /// </summary>
        public string? parity { get; set; }
        public int stopBits { get; set; }
        public bool listen { get; set; }
        public int listenPort { get; set; }
        public string? capacity { get; set; }
        public string? model { get; set; }
        public object? printerName { get; set; }
        public int scaleID { get; set; }
    }
}
