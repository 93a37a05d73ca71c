/*
 * Builds small binary-field lookup tables and wraps field elements, curve points and curve
 * parameters for elliptic-curve arithmetic. SmallField turns a bit width and a polynomial into log
 * and antilog tables, and CurveOrder uses them to fill a per-value count table. FieldElement
 * carries an owning Field plus a limb array and sends +, *, / and Sqrt to that Field, reducing
 * after each multiply. Point pairs two such elements with a Curve and sends its operators to
 * Curve. CurveParameter and FullCurveParameter hold plain parameter values and copy them on Clone.
 */
using System;

namespace Visual.Micro.Utils.Licensing
{
	/// <summary>
	/// Constants conventions used in this code.
	/// l: limb size (in bits)
	/// k: log2(p)
	/// t: length of n in limbs
	/// </summary>
	internal class Constants
	{
		public const int MaxL = 16;			// Max bits per limb
		public const int MaxK = 26*7+11;	// Max bits for P.
	
		private Constants() {}
	};

	//-------------------

	internal class SmallField : ICloneable
	{
		public ushort[] alog = null;
		public ushort[] log = null;
		public uint l;
		public uint Base;
		public uint BaseM1;

		/// <summary>
		/// Builds tables by repeated multiply-by-x modulo the polynomial root|Base: for l0=2,
		/// root=3 the polynomial becomes 7, b runs 1,2,3 giving log[1]=0, log[2]=1, log[3]=2 and
		/// alog[0..2]=1,2,3. Table entries are ushort, so l0 must stay within 16 bits.
		/// </summary>
		public SmallField(uint l0,uint root)
		{
			l=l0; Base=1U<<(int)l0; BaseM1=Base-1;
			log = new ushort[1U<<(int)l0];
			alog=new ushort[1U<<(int)l0];

			// Set Base to 100...000 then root becomes  1xx...xxx
			root |= Base;

			// Extract log using the generator Z.
			
			uint b=1;
			for(uint i=0; i<BaseM1; ++i)
			{
				log[b]=(ushort)i; alog[i]=(ushort)b;
				b=unchecked(b<<1);
				// Since root includes the Base bit, this XOR clears the overflow bit and folds in
				// the reduction in one step.
				if((b&Base) != 0) b ^= root;
			}

			// Zero has no logarithm, so its slot holds BaseM1, a value no real log reaches (real
			// logs run 0..BaseM1-1).
			log[0]=(ushort)BaseM1;
		}

		protected SmallField(SmallField s)
		{
			alog = (ushort[])s.alog.Clone();
			log = (ushort[])s.log.Clone();
			l=s.l; Base=s.Base; BaseM1=s.BaseM1;
		}
	
		~SmallField() {}
		
		public uint[] CurveOrder
		{
			get
			{
				uint[] ret = new uint[Base];	// ret=0x000..00

				uint i=1;
				// Every nonzero value starts at 2 and value 0 starts at 0, before any pair counts
				// are added.
				for(; i<Base; ++i) ret[i]=2;

				for(uint j=1; j<Base; ++j)
				{
					// x is j cubed, found by tripling the log and wrapping modulo BaseM1 before
					// the antilog lookup.
					uint iqr=log[j], iqr3=3U*iqr, t=iqr3%BaseM1, x=alog[t], y, RES;
		
					ret[x] += 2;

					// i==j is skipped in both loops so j^i is never 0, which keeps log[j^i] away
					// from the zero sentinel.
					for(i=1; i<j; ++i) // mult: log to different base
					{
						y=(uint)(log[i]+log[j^i]);
						// Each log is at most BaseM1-1, so the sum is below 2*BaseM1 and one
						// subtraction brings it back into the table range.
						if(y < BaseM1) RES=x^alog[y]; else RES=x^alog[y-BaseM1];
						ret[RES] += 1;
					}
		
					for(i=j+1; i<Base; ++i)
					{
						y=(uint)(log[i]+log[j^i]);
						if(y < BaseM1) RES=x^alog[y]; else RES=x^alog[y-BaseM1];
						ret[RES] += 1;
					}
				}

				return ret;
			}
		}
		public object Clone() { return new SmallField(this); }
	}

	internal class FieldElement : ICloneable
	{
		public Field f;
		/// <summary>
		/// Sized for two operands' worth of limbs so an unreduced product fits before Reduce runs.
		/// </summary>
		public uint[] v = new uint[Constants.MaxK*2];

		protected FieldElement(FieldElement fe)
		{
			// Clone gives the copy its own Field object as well as its own limb array.
			f=(Field)fe.f.Clone();
			v = (uint[])fe.v.Clone();
		}
		public FieldElement() { v[0]=0; }
		public FieldElement(Field fp) { f=fp; v[0]=0; }

		/// <summary>
		/// Hashing and Equals stay reference-based, while the == and != operators compare limb
		/// arrays through Field.Equal.
		/// </summary>
		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public override bool Equals(object obj)
		{
			return base.Equals(obj);
		}
		public static bool operator !=(FieldElement y,FieldElement x)
		{
			return !Field.Equal(y.v,x.v);
		}

		public static bool operator ==(FieldElement y,FieldElement x)
		{
			return Field.Equal(y.v,x.v);
		}
		public static bool operator !=(FieldElement y,uint x)
		{
			return (y.v[0]!=0 || x!=0) && (y.v[1]!=1 || x!=y.v[1]);
		}
		public static bool operator ==(FieldElement y,uint x)
		{
			return (y.v[0]==0 && x==0) || (y.v[1]==1 && x==y.v[1]) ;
		}


		public static FieldElement operator +(FieldElement x,FieldElement y)
		{
			FieldElement ret = new FieldElement(x.f);
			ret.v = x.f.Add(y.v,x.v);
			return ret;
		}

		// This returns the ret after reduction.
		public static FieldElement operator *(FieldElement x,FieldElement y)
		{
			FieldElement ret = new FieldElement(x.f);
			
			ret.v = x.f.Mul(y.v,x.v);
			x.f.Reduce(ret.v);
			return ret;
		}
		
		public static FieldElement operator /(FieldElement y,FieldElement x)
		{
			FieldElement ret = new FieldElement(x.f);
			uint[] tmp=new uint[Constants.MaxK*2];

			// Division is multiplication by the inverse of the divisor, followed by the same
			// reduction as *.
			tmp = x.f.Inverse(x.v);
			ret.v = x.f.Mul(y.v,tmp);
			x.f.Reduce(ret.v);
			return ret;
		}

		// This returns sqrt(x) once.
		public static FieldElement Sqrt(FieldElement x)
		{
			FieldElement ret = new FieldElement(x.f);
			x.f.Sqrt(x.v,ret.v);
			return ret;
		}

		public object Clone() { return new FieldElement(this); }
	}

	internal class Point : ICloneable
	{
		public Curve c;
		public FieldElement x, y;

		public Point() { }

		protected Point(Point p)
		{
			c=p.c;
			x=(FieldElement)p.x.Clone();
			y=(FieldElement)p.y.Clone();
		}

		/// <summary>
		/// The Curve is passed where a Field is expected, so both coordinates use the curve's field
		/// arithmetic.
		/// </summary>
		public Point(Curve cp)
		{
			x=new FieldElement(cp);
			y=new FieldElement(cp);
			c=cp;
		}

		// Point multiply on the same curve. (Use Curve().Mul() if uncertain).
		public static Point operator *(BigInt k,Point p)
		{
			return Curve.Mul(p,k);
		}

		// Point add on the same curve. (Use Curve().Add() if uncertain).
		public static Point operator +(Point p,Point q)
		{
			return p.c.Add(p,q);
		}
		
		// Point subtract on the same curve. ((Use Curve().Sub() if uncertain)
		public static Point operator -(Point p,Point q)
		{
			return p.c.Sub(p,q);
		}
		
		public object Clone() { return new Point(this); }
	}

	//-------------------

	internal class CurveParameter : ICloneable
	{
		public uint l, k, t;
		public uint root, b, nso, ntf;

		public CurveParameter() { }

		protected CurveParameter(CurveParameter cp)
		{
			l=cp.l; k=cp.k; t=cp.t; root=cp.root; b=cp.b; nso=cp.nso; ntf=cp.ntf;
		}

		public CurveParameter(uint lp, uint kp, uint tp, uint rootp, uint bp, uint nsop, uint ntfp)
		{
			l=lp; k=kp; t=tp; root=rootp; b=bp; nso=nsop; ntf=ntfp;
		}

		public object Clone() { return new CurveParameter(this); }
	}

	internal class FullCurveParameter : CurveParameter, ICloneable
	{
		public BigInt tm;
		public BigInt p0, p1;

		public FullCurveParameter(CurveParameter bp)
		{
			l=bp.l; k=bp.k; t=bp.t; root=bp.root; b=bp.b; nso=bp.nso; ntf=bp.ntf;
			p0=(BigInt)0u; p1=(BigInt)0u; tm=(BigInt)0u;
		}

		/// <summary>
		/// The base constructor copies the plain fields; the three big integers are cloned so the
		/// copy owns them.
		/// </summary>
		protected FullCurveParameter(FullCurveParameter fcp) : base(fcp)
		{
			tm=(BigInt)fcp.tm.Clone();
			p0=(BigInt)fcp.p0.Clone();
			p1=(BigInt)fcp.p1.Clone();
		}

		/// <summary>
		/// Hides the base Clone; ICloneable is re-listed on this class, so interface calls reach
		/// this version, but a call through a CurveParameter-typed reference reaches the base one.
		/// </summary>
		public new object Clone() { return new FullCurveParameter(this); }
	}
}
