/*
 * Maps a client IP string to its ClientInfo by trying an exact key first, then the best-matching
 * wildcard key, where a '*' part matches any value in that dotted position.
 */
using System.Collections.Generic;

namespace Melretro.RADIUS.Common
{
    public class ClientCollection : System.Collections.Generic.Dictionary<string, ClientInfo>
    {
        public ClientInfo GetClient(string IP)
        {
            ClientInfo client = null;                                                       // not found by default
            int maxScore = -1;                                                              // no matches

            // An exact key wins outright; on a miss, TryGetValue leaves client null, so the
            // wildcard scan starts from nothing.
            if (TryGetValue(IP, out client))
                return client;

            string[] reqIPParts = IP.Split('.');

            foreach (string key in this.Keys)
            {
                // Keys without '*' could only match exactly, which was already tried above.
                if (key.Contains("*"))
                {
                    int score = 0;
                    bool matched = true;
                    string[] keyParts = key.Split('.');
                    for (int i = 0; i < keyParts.Length; i++)
                    {
                        if (keyParts[i] == "*")
                            continue;
                        else if (keyParts[i] != reqIPParts[i])
                        {
                            matched = false;
                            break;
                        }
                        else
                            score = i + 1;
                    }
                    // Strict comparison keeps the first key enumerated on a tie; "*.*.*.*" scores 0
                    // and "10.*.*.*" scores 1.
                    if (matched && score > maxScore)
                    {
                        maxScore = score;
                        TryGetValue(key, out client);
                    }
                }
            }

            // Null here means neither an exact key nor a wildcard key matched.
            if (client == null)
                Utilities.WriteTraceLogError("Client info not found for: " + IP);

            return client;
        }
    }
}
