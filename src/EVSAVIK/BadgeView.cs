/*
 * Draws a small circular badge or dot over the top of another view. The settings are plain
 * properties, and they take effect only when Init runs. Init clears the children and rebuilds them
 * through InitDot or InitBadge, as IsdotStyle chooses. Both builders add SourceView as child 0 and
 * a nested absolute layout holding the badge shapes as child 1. That nested layout sits at
 * SourceView's horizontal middle, 8 units above its top. ShowOrHide later toggles the shapes
 * inside it without rebuilding anything.
 */
using System;
using ImageCircle.Forms.Plugin.Abstractions;
using Xamarin.Forms;

namespace EVSAVIK
{
    public class BadgeView : AbsoluteLayout
    {
        #region Properties

        //Badge文字属性值
        private Color textColor = Color.White;
        //Badge颜色属性值
        private Color badgeColor = Color.Red;
        //Badge边框颜色属性值
        private Color badgeBorderColor = Color.White;

        //Badge大小属性值
        private Size badgeSize = new Size(18, 18);
        //Badge边框宽度属性值
        private double badgeBorderWidth = 1;

        //源视图的位置偏移的属性值
        private Point sourceViewOffset = Point.Zero;
        //BadgeView位置偏移属性值
        private Point badgeOffset = Point.Zero;
        //Badge中文本的位置偏移的属性值
        private Point lableOffset = Point.Zero;
        //Badge中的文本大小
        private double lableFontSize = 14;
        private View sourceView;
        /// <summary>
        /// Only InitBadge reads this, after parsing it as an integer; the dot style shows no text.
        /// </summary>
        private String text;

        /// <summary>
        /// Every setting below is read only while Init builds the children, so a change made after
        /// Init shows up only when Init is called again.
        /// </summary>
        public View SourceView
        {
            get { return sourceView; }
            set { sourceView = value; }
        }

        public Color TextColor
        {
            get { return textColor; }
            set { textColor = value; }
        }

        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        public Color BadgeColor
        {
            get { return badgeColor; }
            set { badgeColor = value; }
        }

        public Color BadgeBorderColor
        {
            get { return badgeBorderColor; }
            set { badgeBorderColor = value; }
        }

        /// <summary>
        /// The builders use only Width and make each circle square from it, so Height has no
        /// effect.
        /// </summary>
        public Size BadgeSize
        {
            get { return badgeSize; }
            set { badgeSize = value; }
        }

        public double BadgeBorderWidth
        {
            get { return badgeBorderWidth; }
            set { badgeBorderWidth = value; }
        }

        public bool IsdotStyle { get; set; }

        public Point SourceViewOffset
        {
            get { return sourceViewOffset; }
            set { sourceViewOffset = value; }
        }

        public Point BadgeOffset
        {
            get { return badgeOffset; }
            set { badgeOffset = value; }
        }

        public Point LableOffset
        {
            get { return lableOffset; }
            set { lableOffset = value; }
        }

        public double LableFontSize
        {
            get { return lableFontSize; }
            set { lableFontSize = value; }
        }

        #endregion Properties

        private double cWidth;
        private double cHeight;

        protected override void OnSizeAllocated(double width, double height)
        {
            base.OnSizeAllocated(width, height);
            cWidth = width;
            cHeight = height;
        }

        protected override void OnParentSet()
        {
            base.OnParentSet();
        }

        public void Init()
        {
            if (IsdotStyle)
                InitDot();
            else
                InitBadge();
        }

        /// <summary>
        /// Requires an earlier Init with a non-null SourceView, so that child 1 is the nested badge
        /// layout. The exact-type checks toggle only CircleImage and Label children and would skip
        /// subclasses of them.
        /// </summary>
        public void ShowOrHide(bool IsShow = true)
        {
            var layout = (AbsoluteLayout)this.Children[1];
            foreach (var child in layout.Children)
            {
                if ((child.GetType() == typeof(CircleImage)) || (child.GetType() == typeof(Label)))
                    child.IsVisible = IsShow;
            }
        }

        /// <summary>
        /// Builds the dot form: SourceView plus one filled circle in BadgeColor, with no border
        /// ring and no text.
        /// </summary>
        public void InitDot()
        {
            //初始化Layout
            this.Children.Clear();
            this.HorizontalOptions = LayoutOptions.FillAndExpand;
            this.VerticalOptions = LayoutOptions.FillAndExpand;

            // With a null SourceView the view stays empty after the clear, so there is no child 1
            // for ShowOrHide.
            if (this.SourceView != null)
            {
                var badgeLayout = new AbsoluteLayout();
                //布局Source视图
                this.Children.Add(this.SourceView);

                //计算SourceView的位置
                double sourceViewYOffset = 0;
                double sourceViewXOffset = 0;

                // A zero SourceViewOffset means automatic placement: the left edge, centred
                // vertically using this view's Height as it stands when Init runs. For example,
                // Height 40 and HeightRequest 24 give a Y offset of 8.
                if (sourceViewOffset.Equals(Point.Zero))
                {
                    //计算原样视图X和Y时的偏移量
                    sourceViewYOffset = (this.Height - this.sourceView.HeightRequest) / 2;
                    sourceViewXOffset = 0;
                }
                else
                {
                    //如果SourceView的位置不同，那么设置为偏移量
                    sourceViewYOffset = this.SourceViewOffset.Y;
                    sourceViewXOffset = this.SourceViewOffset.X;
                }

                // Position and size come from the requested width and height, not measured ones,
                // so SourceView needs explicit requests.
                double sourceViewWidth = this.sourceView.WidthRequest;

                //设置SourceView的布局边界
                AbsoluteLayout.SetLayoutBounds(this.SourceView, new Rectangle(sourceViewXOffset, sourceViewYOffset, this.sourceView.WidthRequest, this.sourceView.HeightRequest));
                //指定Layout标志为无
                AbsoluteLayout.SetLayoutFlags(this.SourceView, AbsoluteLayoutFlags.None);

                CircleImage badgeBgCircle = new CircleImage();
                badgeBgCircle.FillColor = this.BadgeColor;
                badgeBgCircle.WidthRequest = this.badgeSize.Width;
                badgeBgCircle.HeightRequest = this.badgeSize.Width;


                //设置Badge的布局边界
                AbsoluteLayout.SetLayoutBounds(badgeBgCircle,
                       new Rectangle(1 + this.badgeOffset.X, 1 + this.badgeOffset.Y, badgeBgCircle.WidthRequest, badgeBgCircle.HeightRequest));
                //指定Layout标志为无
                AbsoluteLayout.SetLayoutFlags(badgeBgCircle, AbsoluteLayoutFlags.None);
                //添加Badge背景
                badgeLayout.Children.Add(badgeBgCircle);
                //添加badgeView中Children
                this.Children.Add(badgeLayout);

                //设置foregroundLayout的布局边界
                AbsoluteLayout.SetLayoutBounds(badgeLayout, new Rectangle(sourceViewXOffset + sourceViewWidth / 2, sourceViewYOffset - 8, -1, -1));
                // The badge layout sizes itself from its contents and is anchored at SourceView's
                // horizontal middle, 8 units above its top. For example, SourceView at (0, 8) with
                // width 40 puts the badge layout at (20, 0).
                AbsoluteLayout.SetLayoutFlags(badgeLayout, Xamarin.Forms.AbsoluteLayoutFlags.None);


            }
        }

        /// <summary>
        /// Builds the numbered form: a BadgeBorderColor circle, a smaller BadgeColor circle inset
        /// on it to leave a ring, and a one-character label. These are placed the same way as in
        /// InitDot.
        /// </summary>
        public void InitBadge()
        {
            //初始化Layout
            this.Children.Clear();
            this.HorizontalOptions = LayoutOptions.FillAndExpand;
            this.VerticalOptions = LayoutOptions.FillAndExpand;

            if (this.SourceView != null)
            {
                //绝对布局
                AbsoluteLayout badgeLayout = new AbsoluteLayout();

                //布局Source视图
                this.Children.Add(this.SourceView);

                //计算SourceView的位置
                double sourceViewYOffset = 0;
                double sourceViewXOffset = 0;

                if (sourceViewOffset.Equals(Point.Zero))
                {
                    //计算原样视图X和Y时的偏移量
                    sourceViewYOffset = (this.Height - this.sourceView.HeightRequest) / 2;
                    sourceViewXOffset = 0;
                }
                else
                {
                    //如果SourceView的位置不同，那么设置为偏移量
                    sourceViewYOffset = this.SourceViewOffset.Y;
                    sourceViewXOffset = this.SourceViewOffset.X;
                }

                double sourceViewWidth = this.sourceView.WidthRequest;

                //设置SourceView的布局边界
                AbsoluteLayout.SetLayoutBounds(this.SourceView, new Rectangle(sourceViewXOffset, sourceViewYOffset, this.sourceView.WidthRequest, this.sourceView.HeightRequest));
                //指定Layout标志为无
                AbsoluteLayout.SetLayoutFlags(this.SourceView, AbsoluteLayoutFlags.None);

                CircleImage badgeBgCircle = new CircleImage();
                badgeBgCircle.FillColor = this.BadgeBorderColor;
                badgeBgCircle.WidthRequest = this.badgeSize.Width;
                badgeBgCircle.HeightRequest = this.badgeSize.Width;
                badgeLayout.Children.Add(badgeBgCircle);

                CircleImage badgeFgCircle = new CircleImage();
                badgeFgCircle.FillColor = this.BadgeColor;
                // The inner circle shrinks by the border width on each side. The border circle
                // keeps the default top-left placement. With the defaults, 18 − 2 × 1 = 16, and
                // the inner circle's bounds at (1, 1) centre it, leaving a 1-unit ring. With other
                // border widths, BadgeOffset has to supply the rest of the inset.
                badgeFgCircle.WidthRequest = this.badgeSize.Width - this.badgeBorderWidth * 2;
                badgeFgCircle.HeightRequest = this.badgeSize.Width - this.badgeBorderWidth * 2;

              
              


                //设置Badge的布局边界
                AbsoluteLayout.SetLayoutBounds(badgeFgCircle,
                       new Rectangle(1 + this.badgeOffset.X, 1 + this.badgeOffset.Y, badgeFgCircle.WidthRequest, badgeFgCircle.HeightRequest));
                //指定Layout标志为无
                AbsoluteLayout.SetLayoutFlags(badgeFgCircle, AbsoluteLayoutFlags.None);
                //添加Badge前景
                badgeLayout.Children.Add(badgeFgCircle);



                Label badgeLabel = new Label
                {
                    TextColor = this.TextColor
                };
                // The label always shows a single character. A parsed integer of one character is
                // shown as is, any longer one as "N", and text that doesn't parse (null included)
                // as "n". For example, "7" shows 7, "12" and "-3" show N, and "abc" shows n.
                int c = -1;
                var text = "n";
                if (int.TryParse(this.text,out c))
                {
                    text = c.ToString();
                    text = text.Length > 1 ? "N" : text;
                }
                badgeLabel.Text = text;
                // The label sits 5 units from the badge layout's left edge plus LableOffset and is
                // sized from its text, so its centring on the circle depends on the font size and
                // offsets.
                badgeLabel.FontSize = this.lableFontSize;
                //水平对齐
                badgeLabel.HorizontalTextAlignment = TextAlignment.Center;
                //添加Badge文本
                badgeLayout.Children.Add(badgeLabel);
              


                //设置Badge文本的布局边界
                AbsoluteLayout.SetLayoutBounds(badgeLabel,
                       new Rectangle(5 + this.lableOffset.X, 0 + this.lableOffset.Y, -1, -1));
                //指定Layout标志为无
                AbsoluteLayout.SetLayoutFlags(badgeLabel, AbsoluteLayoutFlags.None);
              
             
                // Added after SourceView, the badge layout becomes child 1, the index ShowOrHide
                // relies on, and is drawn on top of SourceView.
                this.Children.Add(badgeLayout);


                //设置foregroundLayout的布局边界
                AbsoluteLayout.SetLayoutBounds(badgeLayout, new Rectangle(sourceViewXOffset + sourceViewWidth / 2, sourceViewYOffset - 8, -1, -1));
                AbsoluteLayout.SetLayoutFlags(badgeLayout, Xamarin.Forms.AbsoluteLayoutFlags.None);


            }
        }
    }
}
