/*
 * Talks to the local Discord client over its IPC named pipes. Connect probes the pipes, handshakes
 * with the application ID, then starts a background reader thread. SetActivity sends SET_ACTIVITY
 * command frames on the caller's thread. Meanwhile the reader answers pings and raises
 * Disconnected on a close frame, an ERROR event or a read failure. Both writers share _writeLock
 * so their frames never interleave. Each frame is an 8-byte header followed by a UTF-8 JSON body.
 */
using System.IO.Pipes;
using System.Text;
using System.Text.Json.Nodes;

namespace LORVARA.Core.Link.Discord;

public sealed class DiscordIpcClient : IDisposable {
  /// <summary>
  /// Opcodes go in the first four header bytes of each frame; the reader handles ping, close and
  /// frame, and writes pong.
  /// </summary>
  private const int OpHandshake = 0;
  private const int OpFrame = 1;
  private const int OpClose = 2;
  private const int OpPing = 3;
  private const int OpPong = 4;

  /// <summary>
  /// With no index given, Connect probes discord-ipc-0 through discord-ipc-9, that is, indices 0 to
  /// PipeCount-1 inclusive.
  /// </summary>
  private const int PipeCount = 10;

  /// <summary>
  /// Other threads read this field without a lock, so every user copies it to a local before
  /// testing IsConnected.
  /// </summary>
  private NamedPipeClientStream? _pipe;
  private Thread? _reader;

  /// <summary>
  /// A pong written by the reader thread must not interleave its header or body with a SET_ACTIVITY
  /// frame from the caller.
  /// </summary>
  private readonly object _writeLock = new();
  /// <summary>
  /// Volatile because the reader thread polls this flag while other threads set it.
  /// </summary>
  private volatile bool _disposed;

  private string? _lastError;

  public string? LastError => _lastError;

  public bool IsConnected => _pipe is { IsConnected: true };

  public event Action<string>? Disconnected;

  /// <summary>
  /// Pipes are tried in order, and the first that accepts a connection is used. If that pipe then
  /// fails the handshake, Connect returns false without trying the later pipes. For example,
  /// pipeIndex 3 gives start = end = 3, so only discord-ipc-3 is tried.
  /// </summary>
  public bool Connect(string clientId, out string? error, int pipeIndex = -1) {
    error = null;
    if (string.IsNullOrWhiteSpace(clientId)) {
      error = "未填写 Discord 应用 ID";
      _lastError = error;
      return false;
    }

    _lastError = null;
    var start = pipeIndex < 0 ? 0 : pipeIndex;
    var end = pipeIndex < 0 ? PipeCount - 1 : pipeIndex;
    for (var index = start; index <= end; index++) {
      if (_disposed) {
        error = "客户端已释放";
        return false;
      }

      var pipe = new NamedPipeClientStream(".", $"discord-ipc-{index}", PipeDirection.InOut, PipeOptions.Asynchronous);
      try {
        // The 200 ms timeout bounds a full probe to about 2 s; any exception just skips that
        // index.
        pipe.Connect(200);
      }
      catch (Exception) {
        pipe.Dispose();
        continue;
      }

      if (!_Handshake(pipe, clientId, out error)) {
        pipe.Dispose();
        _lastError = error;
        return false;
      }

      // The pipe must be published before the reader starts, because _ReadLoop reads _pipe and
      // exits at once if it is null or disconnected.
      _pipe = pipe;
      _StartReader();
      return true;
    }

    error = "没有找到 Discord 进程（请确认 Discord 桌面端正在运行）";
    _lastError = error;
    return false;
  }

  /// <summary>
  /// Sends {"v":1,"client_id":...} as a handshake frame, then waits up to 3 s for a single reply.
  /// </summary>
  private bool _Handshake(NamedPipeClientStream pipe, string clientId, out string? error) {
    error = null;
    try {
      var hello = new JsonObject { ["v"] = 1, ["client_id"] = clientId };
      _WriteFrame(pipe, OpHandshake, hello.ToJsonString());

      if (!_ReadFrame(pipe, 3000, out var op, out var body)) {
        error = "Discord 没有响应握手";
        return false;
      }

      // Rejection is a close frame (Discord's answer to an unknown application ID) or an ERROR
      // event found by a substring match; any other reply counts as success.
      if (op == OpClose || (op == OpFrame && body != null && body.Contains("\"evt\":\"ERROR\"", StringComparison.OrdinalIgnoreCase))) {
        error = _ExtractMessage(body ?? "") ?? "握手被 Discord 拒绝（应用 ID 可能无效）";
        return false;
      }

      return true;
    }
    catch (Exception ex) {
      error = $"握手失败：{ex.Message}";
      return false;
    }
  }

  /// <summary>
  /// A null activityJson sends "activity": null, which clears the presence; invalid JSON throws
  /// inside the try and returns false. True only means the frame was written, because a rejection
  /// arrives later on the reader as an ERROR event.
  /// </summary>
  public bool SetActivity(string? activityJson, out string? error) {
    error = null;
    var pipe = _pipe;
    if (pipe is not { IsConnected: true }) {
      error = "未连接";
      return false;
    }

    try {
      var args = new JsonObject { ["pid"] = Environment.ProcessId };
      if (activityJson is null) {
        args["activity"] = null;
      }
      else {
        args["activity"] = JsonNode.Parse(activityJson);
      }

      var frame = new JsonObject {
        ["cmd"] = "SET_ACTIVITY",
        ["args"] = args,
        ["nonce"] = Guid.NewGuid().ToString()
      };

      lock (_writeLock) {
        _WriteFrame(pipe, OpFrame, frame.ToJsonString());
      }

      return true;
    }
    catch (Exception ex) {
      error = ex.Message;
      _lastError = error;
      return false;
    }
  }

  private void _StartReader() {
    // A background thread, so it does not keep the process alive on exit.
    _reader = new Thread(_ReadLoop) { IsBackground = true, Name = "Discord-RPC-Reader" };
    _reader.Start();
  }

  /// <summary>
  /// Blocks on each read with no timeout, so it relies on the pipe closing or failing to wake it.
  /// Frames other than ping, close and ERROR events, such as command replies, are read and ignored.
  /// </summary>
  private void _ReadLoop() {
    while (!_disposed) {
      var pipe = _pipe;
      if (pipe is not { IsConnected: true }) {
        break;
      }

      try {
        if (!_ReadFrame(pipe, -1, out var op, out var body)) {
          if (!_disposed) {
            Disconnected?.Invoke("Discord 关闭了连接");
          }

          break;
        }

        if (op == OpPing) {
          lock (_writeLock) {
            // The pong echoes the ping body back unchanged.
            _WriteFrame(pipe, OpPong, body ?? "{}");
          }

          continue;
        }

        if (op == OpClose) {
          Disconnected?.Invoke("Discord 关闭了连接");
          break;
        }

        if (op == OpFrame && body != null && body.Contains("\"evt\":\"ERROR\"", StringComparison.OrdinalIgnoreCase)) {
          _lastError = _ExtractMessage(body) ?? "Discord 返回错误";
          Disconnected?.Invoke(_lastError);
          break;
        }
      }
      catch (Exception ex) {
        if (!_disposed) {
          Disconnected?.Invoke($"读取失败：{ex.Message}");
        }

        break;
      }
    }
  }

  /// <summary>
  /// Each header field is a 4-byte Int32 from BitConverter in host byte order. For example, body
  /// "{}" gives op, then length 2, for 10 bytes in all. Flush pushes the frame out immediately.
  /// </summary>
  private static void _WriteFrame(Stream stream, int op, string json) {
    var data = Encoding.UTF8.GetBytes(json);
    var header = new byte[8];
    BitConverter.GetBytes(op).CopyTo(header, 0);
    BitConverter.GetBytes(data.Length).CopyTo(header, 4);
    stream.Write(header, 0, header.Length);
    stream.Write(data, 0, data.Length);
    stream.Flush();
  }

  /// <summary>
  /// Returns false on timeout, end of stream, or a length outside 0 to 1,048,576 bytes; op may
  /// already be set when the length check fails. An empty body yields json "".
  /// </summary>
  private static bool _ReadFrame(Stream stream, int timeoutMs, out int op, out string? json) {
    op = -1;
    json = null;
    var header = new byte[8];
    if (!_ReadExactly(stream, header, 0, 8, timeoutMs)) {
      return false;
    }

    op = BitConverter.ToInt32(header, 0);
    var length = BitConverter.ToInt32(header, 4);
    if (length is < 0 or > 1024 * 1024) {
      return false;
    }

    var body = new byte[length];
    if (length > 0 && !_ReadExactly(stream, body, 0, length, timeoutMs)) {
      return false;
    }

    json = Encoding.UTF8.GetString(body);
    return true;
  }

  /// <summary>
  /// Loops because a pipe read may return fewer bytes than requested. It returns false on
  /// disconnect, timeout, cancellation or a zero-byte read.
  /// </summary>
  private static bool _ReadExactly(Stream stream, byte[] buffer, int offset, int count, int timeoutMs) {
    // The deadline also cancels a read in progress, so a peer that never answers cannot hold the caller.
    var deadline = timeoutMs < 0 ? long.MaxValue : Environment.TickCount64 + timeoutMs;
    // A timeoutMs of -1 makes this source never cancel, matching the long.MaxValue deadline above.
    using var timeout = new CancellationTokenSource(timeoutMs);
    var read = 0;
    while (read < count) {
      if (stream is NamedPipeClientStream pipe && !pipe.IsConnected) {
        return false;
      }

      if (Environment.TickCount64 > deadline) {
        return false;
      }

      int bytesRead;
      try {
        bytesRead = stream.ReadAsync(buffer, offset + read, count - read, timeout.Token).GetAwaiter().GetResult();
      }
      catch (OperationCanceledException) {
        return false;
      }

      // Zero bytes means the other end closed the pipe.
      if (bytesRead <= 0) {
        return false;
      }

      read += bytesRead;
    }

    return true;
  }

  /// <summary>
  /// Returns data.message from the reply, or null when the body is not JSON, the path is missing,
  /// or the value is not a string.
  /// </summary>
  private static string? _ExtractMessage(string body) {
    try {
      return JsonNode.Parse(body)?["data"]?["message"]?.GetValue<string>();
    }
    catch (Exception) {
      return null;
    }
  }

  /// <summary>
  /// Clears the field before disposing so concurrent users see no pipe; _disposed is left alone, so
  /// Connect still works afterwards.
  /// </summary>
  public void Disconnect() {
    var pipe = _pipe;
    _pipe = null;
    try {
      pipe?.Dispose();
    }
    catch (Exception) {
      // ignore
    }
  }

  /// <summary>
  /// Idempotent. The flag is set before disconnecting so the reader loop and any Connect in
  /// progress see it.
  /// </summary>
  public void Dispose() {
    if (_disposed) {
      return;
    }

    _disposed = true;
    Disconnect();
  }
}
