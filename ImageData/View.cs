using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace ImageData
{
    /// <summary>
    /// Represents a view of a FITS image. Renders black and white or color images to a Bitmap,
	/// which may be used with GDI+.
    /// </summary>
	[ComVisible(false)]
	public class View : IDisposable
	{
		public enum ImageFlip
		{
			None,
			Horizontal,
			Vertical,
			Rotate
		};
		/// <summary>
		/// Initializes a new instance of the <see cref="ImageData.View"/> class.
		/// </summary>
		public View() 
		{
		}
		#region Private members
		#region parallelmapping class
		class parallelmapping
		{
			public parallelmapping(ref float[,] pixarray, int rows, int firstrow,  ref byte[] map,ref byte[] LookUpTable, bool invert){
				this.pixarray=pixarray;
				this.rows=rows;
				this.firstrow=firstrow;
				this.map=map;
				this.lookUpTable=LookUpTable;
				this.invert=invert;
			}
			public float[,] pixarray;
			public byte[] map;
			public byte[] lookUpTable;
			public int rows;
			public int firstrow;
			public bool invert;			
		} //parallelmapping
		#endregion
	
		[StructLayout(LayoutKind.Explicit, Size=4, CharSet=CharSet.Ansi)]
		struct bytesToInt{
			[FieldOffset(0)]public int val;
			[FieldOffset(0)]public byte Blue;
			[FieldOffset(1)]public byte Green;
			[FieldOffset(2)]public byte Red;
			[FieldOffset(3)]public byte Alpha;
		}
		#endregion
			
		bool autosize;
		Image image;
		ImageFlip Flip_;
		bool invert=false;
		PropertyInfo bgPropertyInfo;
		ScreenTransferFunction stf;
		
		float[,] scaledpixmap;        //Size may differ from original image, if scaled
        Size scaledsize;
		Bitmap scaledbitmap;
		bool StretchImage_;
		Bitmap viewmap;
		Control ViewControl_;

	    #region Public interface
		//===============================================================================================
		/// <summary>
		/// Gets the <see cref="System.Drawing.Bitmap"/>that contains the image for viewing.
		/// </summary>
		public Bitmap Bitmap
        {
            get { return viewmap; }
        }
		//===============================================================================================
		/// <summary>
		/// Gets the error message  if something went wrong (e.g. image too big for Bitmap).
		/// </summary>
		public string ErrorMessage
		{
			get {return errormessage;}
		}
		/// <summary>
		/// Gets a flag that is set if an error occurs.
		/// </summary>
		public bool HasError
		{
			get {return !string.IsNullOrEmpty(errormessage);}
		}
	    //===============================================================================================
		/// <summary>
		/// Gets the height of the View's Bitmap.
		/// </summary>
        public int Height
        {
            get { return scaledsize.Height; }
        }
		/// <summary>
		/// Gets or sets the image to view.
		/// </summary>
        public Image Image
		{
			get {return image;}
			set{
				image=value;
				if (viewmap != null) {
					viewmap.Dispose();
					viewmap=null;
				}
			}
		}
		/// <summary>
		/// Gets or sets image flip state.
		/// </summary>
		public ImageFlip Flip
		{
			get{ return Flip_;}
			set {execflip(value);}
		}
		/// <summary>
		/// Gets or sets invert state.
		/// </summary>
		public bool Invert
		{
			get{ return invert;}
			set
			{
				bool change=(invert != value);
				invert=value;
				if (viewmap == null) {		//render first, if Render has not been called yet.
					Render();
					return;
				}
				if (change) {
					invertViewmap();
					display();
				}
			}
		}
		double scale=1.0;
		/// <summary>
		/// Gets the scale factor of the view.
		/// </summary>
		public double Scale
		{
			get {return scale;}
		}
		/// <summary>
		/// Gets or sets the Screen Transfer Function.
		/// </summary>
		public ScreenTransferFunction STF
		{
			get{return stf;}
			set {stf=value;}
		}
		/// <summary>
		/// Gets or sets the size of the View's Bitmap in pixels.
		/// </summary>
		public Size Size
		{
			get { return scaledsize;}
		}

		//===============================================================================================
		/// <summary>
		/// Gets or sets the control to paint the view's Bitmap onto. This member is not required.
		/// </summary>
		public Control ViewControl
		{
			get{return ViewControl_;}
			set
			{
				if(this.ViewControl_!=null){
					this.ViewControl_.Parent.SizeChanged -= parentresized;
				}
				this.ViewControl_=value;
				if(ViewControl_==null){
					bgPropertyInfo=null;
					return;
				}
				bgPropertyInfo = ViewControl_.GetType().GetProperty("BackgroundImage");
				if (bgPropertyInfo == null) {
					ViewControl_ = null;
					throw new Exception("Control " + ViewControl_.Name + " has no BackgroundImage");					
				}
				if(ViewControl_.GetType() == typeof(PictureBox)){
					this.autosize= ((PictureBox)ViewControl_).SizeMode==PictureBoxSizeMode.AutoSize;
	    			StretchImage_= ((PictureBox)ViewControl_).SizeMode==PictureBoxSizeMode.StretchImage;
				}
				else if(ViewControl_.GetType() == typeof(Panel)){
					this.autosize=((Panel)ViewControl_).AutoSize;
					this.StretchImage_=false;
				}
				else{
	    			this.autosize=true;
	    			this.StretchImage_=false;
				}
	    		this.ViewControl_.Parent.SizeChanged += new EventHandler(this.parentresized); 
		}
	}
		/// <summary>
		/// Gets the width of the View's Bitmap.
		/// </summary>
        public int Width
        {
            get { return scaledsize.Width; }
        }
		#endregion

		public bool AutoCenter;
		private string errormessage;
		public object Tag;
		public double BlackpointLevel=0.2, WhitepointLevel=0.975;

		#region Public methods
        /// <summary>
        /// Displays an empty view (black column of black pixels).
        /// </summary>
        public void Clear()
        {
            if (ViewControl_ != null && viewmap != null)
            {
                Graphics g = Graphics.FromImage(viewmap);
                g.Clear(Color.Black);
                g.Dispose();
                ViewControl_.Refresh();
            }
        }
		/// <summary>
		/// Calculates scaled image to fit in ViewControl and create View's Bitmap. Call this after manipulating the pixel values, and
		/// before Render.
		/// </summary>
		public void Create()
		{
			scale=1.0;							//assume first we don't scale
			if (StretchImage_){
				double imgAspect=(double)image.Height/(double)image.Width;
				double contAspect=(double)ViewControl_.Height/(double)ViewControl_.Width;
				if (imgAspect > contAspect){
					scale=(double)ViewControl_.Height/(double)image.Height;
				}
				else
				{
					scale=(double)ViewControl_.Width/(double)image.Width;					
				}
				Create(scale);
			}
			else {
				Create(1.0);
			}
		}
		/// <summary>
		/// Calculates scaled image and create View's Bitmap. Call this after manipulating the pixel values, and before Render.
		/// </summary>
		/// <param name="scale">The scale factor, i.e. a value of 0.5 shows the image half-scale. Passing 1.0 effectively turns
		/// scaling off, and resets Scale to 1.0.</param>
		public void Create(double scale)
		{
			errormessage=string.Empty;
			scaledsize=new Size((int)(image.Width*scale),(int)(image.Height*scale));
			this.scale=scale;
			if (scale==1.0){
					if(image.Bitmap!=null){
						this.scaledbitmap=(Bitmap)image.Bitmap.Clone();
					}
					else{
						this.scaledpixmap=image.PixelArray;
						this.scaledbitmap=null;
					}
				return;
			}
			if(image.Bitmap!=null){
				scaledbitmap=new Bitmap(Width,Height,System.Drawing.Imaging.PixelFormat.Format32bppArgb);
				Graphics g=Graphics.FromImage(scaledbitmap);
				g.InterpolationMode= System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
				g.DrawImage(image.Bitmap,new Rectangle(0,0, Width, Height), 0,0, image.Width, image.Height, GraphicsUnit.Pixel);
				g.Dispose();
				return;
			}
			if (image.PixelArray != null) {
				ResamplingService service=new ResamplingService();
				service.Filter= ResamplingFilters.QuadraticBSpline;
				scaledpixmap=service.Resample(image.PixelArray, scaledsize.Width,scaledsize.Height);
			}
		}

		/// <summary>
		/// Renders pixel array to View's Bitmap with current Screen Transfer Function, and display it in ViewControl, if set.
		/// </summary>
		public void Render()
		{
			Render(this.stf);
		}
		/// <summary>
		/// Renders pixel array to View's Bitmap with specified Screen Transfer Function, and display it in ViewControl, if set.
		/// </summary>
		/// <param name="stf">Screen Transfer Function</param>
		public void Render(ScreenTransferFunction stf)
		{
			if (image==null & scaledpixmap==null) throw new Exception("View:Render, Image or ImageArray was not set"); 
			this.stf=stf;
			try {
				FillViewMap(scaledpixmap,stf);
				if (invert && image.PixelFormat != PixelFormat.Format32bppArgb){		//colorToColor inverts color maps itself
					invertViewmap();
				}
				ImageFlip flip = Flip_;
				Flip_=ImageFlip.None;
				execflip(flip);						//Simulate a "change" state to Flip state
				display();			
			}
			catch (Exception e)
			{
				errormessage=e.Message;
			}
		}
		
		/// <summary>
		/// Display the view's specified Bitmap in the specified Control, if set.
		/// </summary>
		void display()
		{
			if (this.bgPropertyInfo == null || viewmap == null)
				return;
			if (this.ViewControl_ != null) {
				if (autosize) {
					if (!ViewControl_.Size.Equals(viewmap.Size))	//avoid recursion
						ViewControl_.Size = viewmap.Size;
				}
				Object old = bgPropertyInfo.GetValue(ViewControl_, null);
				if (old != null) {									//If prev Bitmap ref exixts,
					if (old != viewmap) {							// and ref's valie/=viewmap
						((System.Drawing.Image)old).Dispose();		//get rid of it
						bgPropertyInfo.SetValue(ViewControl_, null, null);	//and set prev value to null
						bgPropertyInfo.SetValue(ViewControl_, viewmap, null);//display new viewmap
					}
				}
				else
					bgPropertyInfo.SetValue(ViewControl_, viewmap, null);
				ResetExceptionState(ViewControl_);
				ViewControl_.Refresh();	
				parentresized(null,null);
			}
		}
		/// <summary>
		/// Ensures the control is in a "valid" state, if last Render attempt threw an exception.
		/// </summary>
		[System.Security.Permissions.ReflectionPermission(System.Security.Permissions.SecurityAction.Demand, MemberAccess = true)]
		public void ResetExceptionState(Control control)
		{
    		typeof(Control).InvokeMember("SetState", System.Reflection.BindingFlags.NonPublic |
        		                         System.Reflection.BindingFlags.Instance | 
            		                     System.Reflection.BindingFlags.InvokeMethod, 
                		                 null, control, new object[] { 0x400000, false });
		}
		
		/// <summary>
		/// Applies the Screen Transfer Functions to the view's image array.
		/// </summary>
		/// <param name="stf">Screen Transfer Functions.</param>
		/// <param name="pixarray">Pixel values.</param>
		void FillViewMap(float[,] pixarray, ScreenTransferFunction stf)
		{
			if (viewmap != null)
			{
				viewmap.Dispose();
				viewmap=null;
			}

			if (image.PixelFormat == PixelFormat.Format16bppGrayScale)
			{
				viewmap = new Bitmap(scaledsize.Width, scaledsize.Height, PixelFormat.Format32bppArgb);
				grayTo32bit(ref pixarray,stf);
    			return;
			}
			if (image.PixelFormat == PixelFormat.Format8bppIndexed)
			{
				viewmap = new Bitmap(scaledsize.Width, scaledsize.Height, PixelFormat.Format32bppArgb);
				grayTo32bit(ref pixarray, stf);
    			return;
			}		
			if (image.PixelFormat == PixelFormat.Format32bppArgb)
			{
				viewmap=new Bitmap(scaledsize.Width, scaledsize.Height, PixelFormat.Format32bppArgb);
				colorToColor();
    			return;
			}
			throw new Exception("Wrong PixelFormat in Image: " + image.PixelFormat.ToString());
		}
		
		/// <summary>
		/// Copies current Bitmap to view's main map (a the specified color format).
		/// </summary>
		private void colorToColor()
		{
			Graphics g=Graphics.FromImage(this.viewmap);
			g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
			if (invert) {
				//create a color matrix object  
				ColorMatrix mat =new ColorMatrix(new float[][]{
			        new float[] {-1, 0, 0, 0, 0},
			        new float[] {0, -1, 0, 0, 0},
			        new float[] { 0, 0, -1, 0, 0},
			        new float[] { 0, 0, 0, 1, 0},
			        new float[] { 1, 1, 1, 0, 1}});
				//create ImageAttributes Object
				ImageAttributes att=new ImageAttributes();
				//Associate Color Matrix with ImageAttributes Object
		        att.SetColorMatrix(mat);			
				g.DrawImage(scaledbitmap, 
					new Rectangle(0,0,Width,Height),					//destination
					0,0,scaledbitmap.Width,scaledbitmap.Height,
					GraphicsUnit.Pixel,
					att);
			}
			else{					
				g.DrawImage(scaledbitmap, 
					new Rectangle(0,0,Width,Height),					//destination
					0,0,scaledbitmap.Width,scaledbitmap.Height,
					GraphicsUnit.Pixel);
			}
			g.Dispose();
		}
		
		void grayTo32bit(ref float[,] pixarray, ScreenTransferFunction stf)
		{
			byte[] LookUpTable=getLookUpTable(8192,stf);			//13bit precision
			System.Drawing.Imaging.BitmapData BMPData=viewmap.LockBits(new Rectangle(0,0,Width, Height),
	                                                                   System.Drawing.Imaging.ImageLockMode.WriteOnly,
	                                                                   viewmap.PixelFormat);
			byte[] map=new byte[BMPData.Stride*Height];				//pixel array will need padding
			int pos=0;
			int jobs=(Height > System.Environment.ProcessorCount*64)? 
														System.Environment.ProcessorCount : 1;						
			 int jobHeight=Height/jobs;
			Action[] actions=new Action[jobs];
			for (int t=0; t<jobs;t++){		//for each Task (1 Task per core)
				if(t==jobs-1) jobHeight=Height-pos;			//if last task in the parallel loop, grab all remaining pixels
				parallelmapping parms=new parallelmapping(ref pixarray, jobHeight, pos, ref map,ref LookUpTable, invert);
				actions[t]= delegate(){LookUpTransform(parms);};
				pos+=jobHeight;
			}
			try
			{
				Parallel.Invoke(actions);						//one block per thread
			}
			catch (AggregateException ex)
			{
			    Console.WriteLine("An action has thrown an exception. This should never happen.\n{0}", ex.InnerException.ToString());
			}
			Marshal.Copy(map,0, BMPData.Scan0, map.Length);			//write pixel array to Bitmap
			map=null;
			viewmap.UnlockBits(BMPData);
		}
		/// <summary>
		/// Makes an array of 8 bit gray shades with specified length.
		/// </summary>
		/// <param name="tableLength">Length of the array (e.g. 8192=2^13)</param>
		/// <param name="stf">Screen Transfer Function parameters.</param>
		/// <returns>An array of shades.</returns>
		static byte[] getLookUpTable(int tableLength, ScreenTransferFunction stf)
		{
			byte[] LookUpTable=new byte[tableLength];						//We want a lookup table of tableLength resolution for grey levels
			double m=stf.MidtonesBalance;
			double step=1.0/tableLength;
			if (stf.Inverted) {
				//Fill lookup table solving GTF equations, using argument merging shortcut (nstead of solving 2 GTFs)
				int c1=(int)(stf.HighlightClip*tableLength);
				if(c1>=LookUpTable.Length)
					c1=LookUpTable.Length-1;				
				double x=1;
				for (int i=c1; i>-1; i --){
					double el =ScreenTransferFunction.MidtonesTransfer(m, x)*255+0.5;
					LookUpTable[i]=(byte)el;
					x-=step;
				}
				for (int i=c1; i<LookUpTable.Length; i ++){		//pixels beyond whitepoint level are all white (255):
					LookUpTable[i]=255;								//	"burn out" whiteness
				}
			}
			else {		//regular
				int c0=(int)(stf.ShadowClip*tableLength);						//black clipping level
				double x=0;
				for (int i=c0; i<LookUpTable.Length; i ++){				//for each byte index (from C0 to end)
					double el =ScreenTransferFunction.MidtonesTransfer(m, x)*255+0.5;	//use merged GTF
					LookUpTable[i]=(byte)el;							//map 0-255 color
					x+=step;
				}
			}
			return LookUpTable;
		}
		/// <summary>
		/// Does the look-up transform from gray float numbers to integer A8 R8 B8 G8 colors
		/// </summary>
		/// <param name="pixarray">2D gray float pixel array with vertical orientation.</param>
		/// <param name="map">Output 2D color array, padded at end of each row for 4-byte memory alignment needed by
		/// pinned .NET Bitmaps.</param>
		/// <param name="LookUpTable">Shades array.</param>
		/// <param name="firstrow">First row in input pixel array.</param>
		/// <param name="rows">Number of rows starting at first row in input pixel array.</param>
		/// <param name="invert">Flag specifying gray scale invertion.</param>
		/// <returns>True if completed, otherwise false.</returns>
		static bool LookUpTransform(parallelmapping parms)				//using GTF and parallel processing
		{
			bool result=false;
			float[,] pixarray=parms.pixarray;
			int width=pixarray.GetLength(0);
			int mappos = parms.firstrow*width*4;
			int Start = parms.firstrow;
			int Stop = parms.firstrow+parms.rows;
			byte[] LookUpTable=parms.lookUpTable;
			byte[] map= parms.map;
			float N = LookUpTable.Length-1;
			int index=0;
			byte val= 0;
			try{
				for (int j = Start; j < Stop; j++){
					for (int i=0; i < width; i++) {
						index=(int)(pixarray[i,j]*N+0.5);
						val=LookUpTable[index];			//look up transformation
						map[mappos++]=val;
						map[mappos++]=val;
						map[mappos++]=val;												
						map[mappos++]=255; 	//opaque
					}
				}
				result = true;
			}
			catch(Exception e) {
				Console.WriteLine(e.Message);
			}
			return result;
		}
		/// <summary>
		/// Invert colors in View's Bitmap.
		/// </summary>
		void invertViewmap()
		{
            System.Drawing.Imaging.BitmapData BMPData=viewmap.LockBits(new Rectangle(0, 0, Width, Height),
	                                                                   System.Drawing.Imaging.ImageLockMode.ReadWrite,
	                                                                   viewmap.PixelFormat);
			byte[] map=new byte[BMPData.Stride*Height];
			Marshal.Copy(BMPData.Scan0,map,0, map.Length);		//read existing pixels into memory
			for (int i=0; i<map.Length; i++){
				map[i]=(byte)(255-map[i++]);		   //setp 4
				map[i]=(byte)(255-map[i++]);		   //step 4
				map[i]=(byte)(255-map[i++]);		   //step 4
																//skip alpha component
			}
			Marshal.Copy(map,0, BMPData.Scan0, map.Length);		//write new pixels out to memory
			viewmap.UnlockBits(BMPData);						//synchronize the memory and this Bitmap, and unlock the Bitmap
		}
		/// <summary>
		/// Makes an 8 bit gray scale copy of the View's Bitmap.
		/// </summary>
		/// <returns>An 8 bit indexed Bitmap with a gray palette.</returns>
		public Bitmap GetPreview()
		{
			Bitmap preview=new Bitmap(viewmap.Width, viewmap.Height, PixelFormat.Format8bppIndexed);
			BitmapData previewData=preview.LockBits(new Rectangle(0,0,preview.Width,preview.Height),
			                                        ImageLockMode.WriteOnly,
			                                        preview.PixelFormat);
			byte[] grays=new byte[previewData.Stride*Height];
			int padding=previewData.Stride-preview.Width;			//bytes at end of each row
			int pos=0;
			BitmapData viewData=viewmap.LockBits(new Rectangle(0,0,viewmap.Width,viewmap.Height),
			                                     ImageLockMode.ReadOnly,
			                                     viewmap.PixelFormat);
			int[] pixels=new int[viewData.Stride*Height];
			int pixpos=0;
			Marshal.Copy(viewData.Scan0, pixels, 0, pixels.Length/4);	//read existing pixels into memory
			for (int j=0; j<Height; j++){
				for (int i=0; i<Width; i++){
					Color color=Color.FromArgb(pixels[pixpos++]);
					int gray=(int)(color.R*0.3+color.G*0.59+color.B*0.11);	//luminance
					grays[pos++]=(byte)gray;
				}
				pos+=padding;
			}
			Marshal.Copy(grays,0, previewData.Scan0, grays.Length);	//write gray pixels to Bitmap
			grays=null;
			preview.UnlockBits(previewData);
			viewmap.UnlockBits(viewData);
			ColorPalette palette=preview.Palette;
			for (int i=0; i<256; i++){
				palette.Entries[i]=Color.FromArgb(255,i,i,i);			//gray shades
			}
			preview.Palette=palette;
			return preview;
		}
		#endregion
		public void Paint(IntPtr hwnd)
		{
			if (this.viewmap == null) {
				Render();
			}
			var g=Graphics.FromHwnd(hwnd);
			g.DrawImageUnscaled(viewmap,new Point());
			g.Dispose();

		}
		public void Paint(Graphics g)
		{
			if (this.viewmap == null) {
				Render();
			}
			g.DrawImageUnscaled(viewmap,new Point());
		}
		public void Paint(System.Drawing.Image img)
		{
			if (this.viewmap == null) {
				Render();
			}
			var g=Graphics.FromImage(img);
			g.DrawImageUnscaled(viewmap,new Point());
			g.Dispose();
		}
		/// <summary>
		/// Paints custom crosshair(s), using View's Flip and Scale.
		/// </summary>
		/// <param name="g">Application Graphics object.</param>
		/// <param name="Rotate">Angle in degrees (0-360), placed counterclockwise from horizontal.</param>
		/// <param name="crosscolor">Color of the crosshair.</param>
		public void PaintCrosshair(Graphics g, double Rotate, Color crosscolor)
		{
			if (image == null) {		//fill view if no image
				PointF o=new PointF((ViewControl_.ClientRectangle.Width)/2.0f,(ViewControl_.ClientRectangle.Height)/2.0f);
	    		using (Pen cross = new Pen(crosscolor)) {
					g.DrawLine(cross,0.0f,o.Y,ViewControl_.ClientRectangle.Width-1,o.Y);
					g.DrawLine(cross,o.X,0.0f,o.X,ViewControl_.ClientRectangle.Height-1);
	    		}
				return;
			}
			PointF center=new PointF((image.Width)/2.0f,(image.Height)/2.0f);
			double R = Math.Sqrt(Math.Pow(image.Width/2,2)+Math.Pow(image.Height,2));
    		using (Pen cross = new Pen(crosscolor)) {
    			double angle = Rotate*Math.PI/180.0;
    			for (int i=0; i<2; i++){
    				//Image to View coordinate transformations :
    				double s = Math.Sin(angle);
    				double c = Math.Cos(angle);
    				double x0 = center.X-(float)(R*c);
    				double x1 = center.X+(float)(R*c);
    				double y0 = center.Y-(float)(R*s);
    				double y1 = center.Y+(float)(R*s);
    				PointF p1 = ImageToView(x0,y0);
    				PointF p2 = ImageToView(x1,y1);
    				g.DrawLine(cross,p1,p2);	      					//painting
    				angle+= Math.PI/2.0;
    			}						//next orthogonal line
    		}
		}
		
		public PointF PaintStarLocation(Graphics g, ImageStar Star, Color crosscolor, float crosslen)
		{
			PointF p=ImageToView(Star.X, Star.Y);
			
    		using (Pen cross = new Pen(crosscolor)) {
				paint_cross(g, cross, crosscolor, p, crosslen);
    		}
    		return p;
		}

		public PointF PaintStarLocation(Graphics g, double x, double y, Color crosscolor, float crosslen)
		{
			PointF p=ImageToView(x,y);
			
    		using (Pen cross = new Pen(crosscolor)) {
				paint_cross(g, cross, crosscolor, p, crosslen);
    		}
    		return p;
		}
		public void PaintStarLocations(Graphics g, Color crosscolor, float crosslen)
		{
			using (Pen cross = new Pen(crosscolor)) {
				foreach (ImageStar star	in image.Stars){
					PointF p=ImageToView(star.X, star.Y);
					paint_cross(g, cross, crosscolor, p, crosslen);
					if (star.InnerAperture>0){
						paint_circle(g, cross, crosscolor, p, (float)star.InnerAperture/2.0f);
					}
				}
    		}
		}
		
		void paint_cross(Graphics g, Pen crosspen, Color c, PointF p, float crosslen){
			float len=crosslen/2.0f;
			g.DrawLine(crosspen, p.X-len, p.Y, p.X-3.0f, p.Y);
			g.DrawLine(crosspen, p.X+len, p.Y, p.X+3.0f, p.Y);
			g.DrawLine(crosspen, p.X, p.Y-len, p.X, p.Y-3);
			g.DrawLine(crosspen, p.X, p.Y+len, p.X, p.Y+3);
		}
		
		void paint_circle(Graphics g, Pen crosspen, Color c, PointF p,  float radius){
			g.DrawEllipse(crosspen, p.X-radius, p.Y-radius, radius+radius, radius+radius);
		}
	    /// <summary>
	    /// Takes a specified point from image space to view space.
	    /// </summary>
	    /// <param name="p">A point in image space.</param>
	    /// <returns>A point in view space.</returns>
		public Point ImageToView(Point p)
		{
			int x=(int)(p.X*scale);
			int y=(int)(p.Y*scale);
			switch (Flip_) {
				default:{
					return new Point(x,y);
				}
				case ImageFlip.Horizontal:{
						return new Point(Width-  x,y);
				}
				case ImageFlip.Vertical:{
						return new Point(x, Height -   y);						
                }
				case ImageFlip.Rotate:{
						return new Point(Width -  x, Height -  y);
                }
			}
		}
	    /// <summary>
	    /// Takes a specified point from image space coordinate to view space coordinate.
	    /// </summary>
	    /// <param name="x">Horizontal image coordinate.</param>
	    /// <param name="y">Vertical image coordinate.</param>
	    /// <returns>A point in view space.</returns>
		public PointF ImageToView(double x, double y)
		{
			float xc=(float)(x*scale);
			float yc=(float)(y*scale);
			switch (Flip_) {
				default:{
					return new PointF(xc,yc);
				}
				case ImageFlip.Horizontal:{
						return new PointF(scaledsize.Width-  xc,yc);
				}
				case ImageFlip.Vertical:{
						return new PointF(xc, scaledsize.Height -   yc);						
                }
				case ImageFlip.Rotate:{
						return new PointF(scaledsize.Width -  xc, scaledsize.Height -  yc);
                }
			}
		}
		
		/// <summary>
		/// Takes a specified rectangle from image space to view space.
		/// </summary>
		/// <param name="R">A rectangle in image space.</param>
		/// <returns>A rectangle in view space.</returns>
		public Rectangle ImageToView(Rectangle R)
		{
			Point p=ImageToView(R.Location);
			Size s=new Size((int)Math.Round(R.Width*scale), (int)Math.Round(R.Height*scale));
			switch (Flip_) {
				case ImageFlip.Horizontal:{
					p=new Point(p.X-s.Width,p.Y);
						break;
				}								
				case ImageFlip.Vertical:{
					p=new Point(p.X,p.Y-s.Height);
						break;
				}
				case ImageFlip.Rotate:{
					p=new Point(p.X-s.Width,p.Y-s.Height);
						break;
				}
			}
			return new Rectangle(p,s);
			
		}
		/// <summary>
		/// Takes a specified point from view space to image space coordinate.
		/// </summary>
		/// <param name="p">A point in view space.</param>
		/// <returns>A point in image space.</returns>
		public Point ViewToImage(Point p)
		{
			int x=(int)(p.X/scale);
			int y=(int)(p.Y/scale);
			switch (Flip_) {
				default:{
					return new Point(x,y);
				}
				case ImageFlip.Horizontal:{
						return new Point(image.Width- x,y);
                }
				case ImageFlip.Vertical:{
						return new Point(x,image.Height -  y);						
                }
				case ImageFlip.Rotate:{
						return new Point(image.Width-  x,image.Height-  y);
                }
			}
		}
		/// <summary>
		/// Takes a specified rectangle from view space to image space.
		/// </summary>
		/// <param name="R">A rectangle in view space.</param>
		/// <returns>A rectangle in image space.</returns>
		public Rectangle ViewToImage(Rectangle R)
		{
			Point p=ViewToImage(R.Location);
			Size s=new Size((int)Math.Round(R.Width/scale), (int)Math.Round(R.Height/scale));
			switch (Flip_) {
				case ImageFlip.Horizontal:{
					p=new Point(p.X-s.Width,p.Y);
						break;
				}								
				case ImageFlip.Vertical:{
					p=new Point(p.X,p.Y-s.Height);
						break;
				}
				case ImageFlip.Rotate:{
					p=new Point(p.X-s.Width,p.Y-s.Height);
						break;
				}
			}
			return new Rectangle(p,s);
		}
		/// <summary>
		/// Takes a specified point from view space coordinate to image space coordinate.
		/// </summary>
		/// <param name="x">Horizontal view coordinate.</param>
		/// <param name="y">Vertical view coordinate.</param>
		/// <returns>Horizontal and vertical coordinates in an array {x,y}.</returns>
		public double[] ViewToImage(double x, double y)
		{
			double xc=x/scale;
			double yc=y/scale;
			double[] coord=new double[2];
			switch (Flip_) {
				case ImageFlip.None:{
					coord[0]=xc;
					coord[1]=yc;
					break;
				}
				case ImageFlip.Horizontal:{
					coord[0]=image.Width-xc;
					coord[1]=yc;
					break;
				}
				case ImageFlip.Vertical:{
					coord[0]=xc;
					coord[1]=image.Height-yc;
					break;
				}
				case ImageFlip.Rotate:{
					coord[0]=image.Width-xc;
					coord[1]=image.Height-yc;
					break;
				}
			}
			return coord;

		}

		public ImageStar Find(Point p, double background, int aperture, bool fromStars)
		{
			Point p1=ViewToImage(p);
			return image.Find(p1,background,aperture, fromStars);
		}

		void execflip(ImageFlip flip)
		{
			if (viewmap == null)
			{
				Flip_ = flip;
				return;
			}
			if (Flip_==flip) return;		//ingnore
            
			int n=(int)Flip_+(int)flip;		//n: flip difference, from 0,3
											//0: do nothing
											//1: horizontal
											//2: vertical
											//3: horizontal+vertical = rotate 180
			if (n>3) n=6-n;					//6-n gives correct value for horizontal+rotate and vertical+rotate necessary steps
			ImageFlip f=(ImageFlip)n;		//necessary flip step
			switch (f){
				case ImageFlip.Horizontal:
				{
					viewmap.RotateFlip(RotateFlipType.RotateNoneFlipX);
					break;
				}
				case ImageFlip.Vertical:
				{
					viewmap.RotateFlip(RotateFlipType.Rotate180FlipX);
					break;
				}
				case ImageFlip.Rotate:
				{
					viewmap.RotateFlip(RotateFlipType.Rotate180FlipNone);
					break;
				}
				case ImageFlip.None:
				{													//this happens when n=6-n
					switch (Flip_){
						case ImageFlip.Horizontal:
						{
							viewmap.RotateFlip(RotateFlipType.RotateNoneFlipX);
							break;
						}
						case ImageFlip.Vertical:
						{
							viewmap.RotateFlip(RotateFlipType.Rotate180FlipX);
							break;
						}
						case ImageFlip.Rotate:
						{
							viewmap.RotateFlip(RotateFlipType.Rotate180FlipNone);
							break;
						}
					}
					break;
				}
			}
			display();
			Flip_=flip;
		}
		/// <summary>
		/// Centers viewing control in its parent control, when parent's size changed.
		/// </summary>
		/// <param name="sender">Object that triggers the event.</param>
		/// <param name="e"><see cref="EventArgs"/></param>
        void parentresized(object sender, EventArgs e)
        {
            if (this.AutoCenter && this.ViewControl_.Parent != null){
                Rectangle r=this.ViewControl_.Parent.ClientRectangle;
                int x=(r.Width - this.ViewControl_.Width) / 2;
                int y=(r.Height - this.ViewControl_.Height)/2;
                if (x < 0) x=0;
                if (y < 0) y=0;
                this.ViewControl_.Location = new Point(x,y);
                return;
            }
        }
		
		public void Dispose()
		{						//safe to dispose of View memory
			if (viewmap!=null){
				viewmap.Dispose();
				viewmap=null;
			}								//don't destroy image, just return. It could be used for further analysis
			scaledpixmap=null;
			ViewControl=null;
			if (scaledbitmap!=null) 
				scaledbitmap.Dispose();
			scaledbitmap=null;
		}
	}
}
