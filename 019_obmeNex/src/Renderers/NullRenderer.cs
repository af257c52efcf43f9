/*
 * Renderer that does nothing: CreateImage writes no image, and PrepareRenderer and ClearRenderer
 * always report success by returning true.
 */
using NLog;

using obmeNex.Charts;

namespace obmeNex.Renderers
{
  public sealed class NullRenderer : BaseRenderer
  {
    public override void CreateImage(BaseChartData poChart, string psImageFilename, string psFileTitlePropertyText)
    {
      // pseudo image.
    }

    public override bool PrepareRenderer()
    { 
      return true;
    }

    public override bool ClearRenderer()
    { 
      return true;
    }
  }
}
