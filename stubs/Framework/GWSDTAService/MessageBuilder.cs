// Stand-in for the DTA service framework's GWSDTAService.MessageBuilder: builds one log line from parts.
using System.Collections.Generic;
using System.Diagnostics;

namespace GWSDTAService
{
    public partial class MessageBuilder
    {
        private readonly List<string> _parts = new List<string>();

        public MessageBuilder(params string[] parts)
        {
            _parts.AddRange(parts);
        }

        public MessageBuilder Append(params string[] parts)
        {
            _parts.AddRange(parts);
            return this;
        }

        public MessageBuilder AppendSearchResult(object result)
        {
            return Append(result == null ? "not found" : "found");
        }

        public MessageBuilder AppendElapsed(Stopwatch stopwatch)
        {
            return Append($"elapsed={stopwatch.ElapsedMilliseconds}ms");
        }

        public MessageBuilder AppendFailure()
        {
            return Append("failed");
        }

        public override string ToString()
        {
            return string.Join(" | ", _parts);
        }
    }
}
