Texture2D shaderTexture : register(t0);
SamplerState sampleType : register(s0);

// settings: opacity, straight target, straight source, replace (flags 0 or 1).
// crop: x0, y0, x1, y1 in texture coordinates; cropfeather: the ramp widths inside each edge.
cbuffer PixelBuffer : register(b0)
{
	float4 settings;
	float4 crop;
	float4 cropfeather;
};

struct PixelInput
{
	float4 position : SV_POSITION;
	float2 tex : TEXCOORD0;
};

float4 TexturePixelShader(PixelInput input) : SV_TARGET
{
	float4 color = shaderTexture.Sample(sampleType, input.tex);
	if (settings.z > 0)
		color.rgb *= color.a;
	float2 fromStart = (input.tex - crop.xy) / max(cropfeather.xy, 1e-6);
	float2 toEnd = (crop.zw - input.tex) / max(cropfeather.zw, 1e-6);
	float2 edge = saturate(min(fromStart, toEnd));
	color *= edge.x * edge.y * settings.x;
	if (settings.y > 0 && color.a > 0)
		color.rgb /= color.a;
	return color;
}
