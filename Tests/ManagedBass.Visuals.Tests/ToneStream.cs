using System.Net;
using System.Net.Sockets;
using System.Text;
using ManagedBass;
using Xunit;

/// <summary>
/// The test tone (left 1 kHz, right 5 kHz, 44.1 kHz MP3), or another file of data, served once by
/// a local HTTP server and played as an internet stream.
/// </summary>
sealed class ToneStream : IDisposable
{
    readonly TcpListener Listener = new(IPAddress.Loopback, 0);
    readonly Task Server;

    public int Handle { get; private set; }

    public ToneStream(string FileName = "visuals_tone.mp3")
    {
        byte[] Mp3 = File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(typeof(ToneStream).Assembly.Location)!, "data", FileName));
        Listener.Start();
        Server = Task.Run(() => Serve(Mp3));

        Bass.Init();
        Handle = Bass.CreateStream($"http://127.0.0.1:{((IPEndPoint)Listener.LocalEndpoint).Port}/tone.mp3", 0, BassFlags.Default, null);
        Assert.True(Handle != 0, "CreateStream: " + Bass.LastError);
        Bass.ChannelPlay(Handle);
        // One FFT2048 frame of played audio is 46 ms
        Thread.Sleep(300);
    }

    void Serve(byte[] Mp3)
    {
        try
        {
            using TcpClient Client = Listener.AcceptTcpClient();
            NetworkStream Net = Client.GetStream();
            string Request = "";

            while (!Request.EndsWith("\r\n\r\n"))
            {
                int B = Net.ReadByte();
                if (B < 0) return;
                Request += (char)B;
            }

            byte[] Head = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK\r\nContent-Type: audio/mpeg\r\n\r\n");
            Net.Write(Head, 0, Head.Length);
            Net.Write(Mp3, 0, Mp3.Length);
        }
        catch (Exception)
        {
            // the stream was freed before it was read to the end
        }
    }

    /// <summary>Frees the stream; the handle is then unknown to BASS.</summary>
    public void Free()
    {
        if (Handle != 0) Bass.StreamFree(Handle);
        Handle = 0;
    }

    public void Dispose()
    {
        Free();
        Listener.Stop();
        Server.Wait(2000);
    }
}
