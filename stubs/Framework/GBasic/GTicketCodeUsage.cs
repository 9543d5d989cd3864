// Stand-in for the framework's GBasic.GTicketCodeUsage: a till ticket code split into the ticket's code and its
// usage, as the company's ticket-code table in the till's data file (GData/TillData.cs) gives them:
//   [TicketCodes <company>]   <ticket code> = <ticket code>,<usage>
// A ticket code that the table does not hold is the ticket's own code with usage 0.
namespace GBasic
{
    public partial class GTicketCodeUsage
    {
        public GTicketCodeUsage(string companyCode, string ticketCode)
        {
            Code = ticketCode;
            string[] v = GData.TillData.Read(GData.TillData.Section("TicketCodes", companyCode), ticketCode);
            string[] parts = v == null ? new string[0] : v[0].Split(',');
            short usage;
            if (parts.Length == 2 && short.TryParse(parts[1], out usage))
            {
                Code = parts[0].Trim();
                Usage = usage;
            }
        }

        public string Code { get; private set; }
        public short Usage { get; private set; }
    }
}
