/*
 * Maps crop rectangles and pixels between a rotated desktop frame and the unrotated buffer it is
 * stored in, with rotation codes 0 to 4. SourcePoint holds the per-pixel mapping. SourceCrop and
 * Read both use it: SourceCrop turns a frame-space rectangle into a source-space box, and Read
 * copies a mapped 4-byte-per-pixel texture into a packed array in frame orientation.
 */
using System;
using System.Runtime.InteropServices;

namespace LORVARA.Core.UI;

/// <summary>
/// 桌面复制帧是未经客户端窗口裁剪的完整输出画面。
/// 裁剪必须在旋转后的画面坐标系统中进行，否则 DXGI 会把源裁剪框的坐标与缓冲区布局混淆，只能读到部分画面。
/// </summary>
public static class DesktopDuplicationPixels
{
    /// <summary>返回旋转前的源坐标系统中的裁剪矩形。</summary>
    public static Crop SourceCrop(
        int x, int y, int width, int height,
        int sourceWidth, int sourceHeight, uint rotation)
    {
        // Rotations 2 and 4 swap the axes, so the frame's width is the source's height.
        var sideways = rotation is 2 or 4;
        var frameWidth = sideways ? sourceHeight : sourceWidth;
        var frameHeight = sideways ? sourceWidth : sourceHeight;
        // The long casts stop x + width from overflowing before it is compared. A rotation above 4
        // is not rejected here; SourcePoint throws for it.
        if (sourceWidth <= 0 || sourceHeight <= 0 || width <= 0 || height <= 0 ||
            x < 0 || y < 0 || (long)x + width > frameWidth || (long)y + height > frameHeight)
            throw new ArgumentOutOfRangeException(nameof(width), "Crop must stay inside its desktop output.");

        // Only the two opposite corners, using inclusive last pixels, are mapped. Rotation can
        // reverse their order, so Min and Abs normalise the box. For rotation 2 with a 1920x1080
        // source, crop (10,20,100,50) maps to (20,1069) and (69,970), giving (20,970,50,100).
        var start = SourcePoint(x, y, sourceWidth, sourceHeight, rotation);
        var end = SourcePoint(x + width - 1, y + height - 1, sourceWidth, sourceHeight, rotation);
        return new(
            Math.Min(start.X, end.X),
            Math.Min(start.Y, end.Y),
            Math.Abs(start.X - end.X) + 1,
            Math.Abs(start.Y - end.Y) + 1);
    }

    /// <summary>复制已旋转映射的图像并强制填充为不透明 Alpha。</summary>
    public static void Read(
        nint data, int rowPitch, byte[] target, int width, int height, uint rotation)
    {
        if (data == nint.Zero) throw new ArgumentNullException(nameof(data));
        // Checked arithmetic throws on oversized dimensions instead of wrapping.
        var rowBytes = checked(width * 4);
        var expectedBytes = checked(rowBytes * height);
        // Width and height describe the output, so for sideways rotations the mapped source buffer
        // has them swapped.
        var sourceWidth = rotation is 2 or 4 ? height : width;
        var sourceHeight = rotation is 2 or 4 ? width : height;
        if (rotation > 4 || width <= 0 || height <= 0 || rowPitch < checked(sourceWidth * 4) || target.Length != expectedBytes)
            throw new ArgumentException("Invalid mapped texture dimensions.");
        // Computes the largest source offset up front so that an overflow throws before any byte
        // is written.
        _ = checked((sourceHeight - 1) * rowPitch + sourceWidth * 4);

        for (var y = 0; y < height; y++)
        {
            // Unrotated rows are copied whole, and rowPitch skips any padding at the end of each
            // source row.
            if (rotation is 0 or 1)
                Marshal.Copy(data + checked(y * rowPitch), target, y * rowBytes, rowBytes);
            else
            {
                for (var x = 0; x < width; x++)
                {
                    // Each output pixel reads its 4 bytes from the mapped source position.
                    var source = SourcePoint(x, y, sourceWidth, sourceHeight, rotation);
                    var sourceOffset = checked(source.Y * rowPitch + source.X * 4);
                    var targetOffset = y * rowBytes + x * 4;
                    for (var byteIndex = 0; byteIndex < 4; byteIndex++)
                        target[targetOffset + byteIndex] = Marshal.ReadByte(data, sourceOffset + byteIndex);
                }
            }
        }
        // Every fourth byte, starting at index 3, is set to 255, whatever the source held there.
        for (var alpha = 3; alpha < target.Length; alpha += 4) target[alpha] = 255;
    }

    /// <summary>沿用 DXGI DXGI_MODE_ROTATION 的前向定义。</summary>
    public static (int X, int Y) SourcePoint(
        int x, int y, int width, int height, uint rotation) => rotation switch
        {
            0 or 1 => (x, y),
            2 => (y, height - 1 - x),
            3 => (width - 1 - x, height - 1 - y),
            4 => (width - 1 - y, x),
            _ => throw new ArgumentOutOfRangeException(nameof(rotation))
        };

    public readonly record struct Crop(int X, int Y, int Width, int Height);
}
