/*
 * Five category values, numbered zero to four in declaration order.
 */
namespace LORVARA.Core.Minecraft.Options;

/// <summary>按键、鼠标、视野、辅助、音频五个分类。</summary>
public enum PersonalOptionsCategory
{
    Keys,
    Mouse,
    View,
    Accessibility,
    Audio,
}
