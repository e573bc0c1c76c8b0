/// <summary>
/// Plain holder for a job's code and location and its customer's name and number.
/// </summary>
public class JobInfo
{
	public string JobCode { get; set; }
	public string JobLocation { get; set; }
	public string CustomerName { get; set; }
	public string CustomerNumber { get; set; }
}
