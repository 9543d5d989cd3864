// Stand-in for the access-control server's handshake interface (transport side): answers GSocket's framed
// TCP exchange on 127.0.0.1 and the exchange folder (each Import--*.txt gets an answer file of the same
// name ending in .err). The answers come from HandshakeStore.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace HandshakeServer
{
    public sealed class HandshakeStandIn : IDisposable
    {
        private const short MagicWord = 4098;
        private readonly HandshakeStore _store = new HandshakeStore();
        private readonly TcpListener _listener;
        private readonly string _folder;
        private readonly Thread _folderThread;
        private volatile bool _stopped;
        private readonly System.Collections.Generic.Dictionary<string, DateTime> _answered =
            new System.Collections.Generic.Dictionary<string, DateTime>(); // request file -> its write time when answered

        /// <summary>Listens on 127.0.0.1:port (0: a free port, see Port) and, if folder is given, watches it.</summary>
        public HandshakeStandIn(int port, string folder)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(AcceptLoop) { IsBackground = true }.Start();
            if (folder != null)
            {
                _folder = folder;
                Directory.CreateDirectory(folder);
                _folderThread = new Thread(FolderLoop) { IsBackground = true };
                _folderThread.Start();
            }
        }

        public int Port { get; private set; }

        public void Dispose()
        {
            _stopped = true;
            _listener.Stop();
            if (_folderThread != null) _folderThread.Join(1000);
        }

        private void AcceptLoop()
        {
            while (!_stopped)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        /// <summary>
        /// Frames: magic word (2 bytes), telegram id (4), command (2: 0 keep-alive, 1 request), payload length (4),
        /// all big-endian, then the payload: "KEEPALIVE" in ASCII, or the TSData text in UTF-16LE.
        /// The answer frame repeats id and command; its payload is "KEEPALIVE" or the HSHData text.
        /// </summary>
        private void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    byte[] header;
                    while ((header = ReadExactly(stream, 12)) != null)
                    {
                        if (ReadInt(header, 0, 2) != MagicWord) return;
                        int id = ReadInt(header, 2, 4);
                        short command = (short)ReadInt(header, 6, 2);
                        byte[] payload = ReadExactly(stream, ReadInt(header, 8, 4));
                        if (payload == null) return;
                        byte[] answer = command == 0
                            ? Encoding.ASCII.GetBytes("KEEPALIVE")
                            : Encoding.Unicode.GetBytes(_store.Answer(Encoding.Unicode.GetString(payload)));
                        var frame = new byte[12 + answer.Length];
                        WriteInt(frame, 0, 2, MagicWord);
                        WriteInt(frame, 2, 4, id);
                        WriteInt(frame, 6, 2, command);
                        WriteInt(frame, 8, 4, answer.Length);
                        Array.Copy(answer, 0, frame, 12, answer.Length);
                        stream.Write(frame, 0, frame.Length);
                    }
                }
                catch (IOException) { }
            }
        }

        private void FolderLoop()
        {
            while (!_stopped)
            {
                try
                {
                    foreach (string request in Directory.GetFiles(_folder, "Import--*.txt"))
                    {
                        string answerPath = Path.ChangeExtension(request, ".err");
                        DateTime written = File.GetLastWriteTimeUtc(request), before;
                        if (File.Exists(answerPath) || (_answered.TryGetValue(request, out before) && before == written)) continue;
                        string answer = _store.Answer(File.ReadAllText(request));
                        // Written under another name first, so the client never reads a half-written answer.
                        File.WriteAllText(answerPath + ".tmp", answer, Encoding.UTF8);
                        File.Move(answerPath + ".tmp", answerPath);
                        _answered[request] = written;
                    }
                }
                catch (IOException) { }
                Thread.Sleep(20);
            }
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            int done = 0;
            while (done < count)
            {
                int read = stream.Read(buffer, done, count - done);
                if (read == 0) return null;
                done += read;
            }
            return buffer;
        }

        private static int ReadInt(byte[] data, int at, int size)
        {
            int value = 0;
            for (int i = 0; i < size; i++) value = (value << 8) | data[at + i];
            return size == 2 ? (short)value : value;
        }

        private static void WriteInt(byte[] data, int at, int size, int value)
        {
            for (int i = size - 1; i >= 0; i--, value >>= 8) data[at + i] = (byte)value;
        }
    }
}
